/*
 * Finds one unit's inspection result for a week of year and a year, reading the local table
 * without a pull. The unit compares upper-cased and trimmed on both sides. Week and year must
 * match exactly, and the year is a string, so '2024' and ' 2024' differ. The result is the first
 * match, or null.
 */
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using HazMat.DataObjects;
using HazMat.DataStore.Abstractions;
using HazMat.Utils.Helpers;

namespace HazMat.DataStore.Azure
{
    /// <summary>
    /// The inspection result of each unit, one per unit, week and year.
    /// </summary>
    public class HZP_SELRIZA_Inspection_ResultsStore : BaseStore<HZP_SELRIZA_Inspection_Results>, IHZP_SELRIZA_Inspection_ResultsStore
    {
        public async Task<HZP_SELRIZA_Inspection_Results> GetUnitRecord(string unit, int weekOfYear, string year)
        {
            await InitializeStore().ConfigureAwait(false);
            var rows = await Table.Where(r => r.HZ_Unit.ToUpper().Trim() == unit.ToUpper().Trim() && r.HZ_WeekOfYear == weekOfYear && r.HZ_Year == year)
                .ToListAsync().ConfigureAwait(false);
            return rows.FirstOrDefault();
        }

        public override string identifier => "HZP_SELRIZA_Inspection_Results";
    }
}
