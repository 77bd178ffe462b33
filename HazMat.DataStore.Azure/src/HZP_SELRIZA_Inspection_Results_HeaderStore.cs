/*
 * Finds the zone inspection header for the signed-in user's site, a zone, a week of year and a
 * year, reading the local table without a pull. Site and zone compare upper-cased and trimmed on
 * both sides. Week and year must match exactly.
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
    /// The inspection of each zone, one per zone, week and year.
    /// </summary>
    public class HZP_SELRIZA_Inspection_Results_HeaderStore : BaseStore<HZP_SELRIZA_Inspection_Results_Header>, IHZP_SELRIZA_Inspection_Results_HeaderStore
    {
        public async Task<HZP_SELRIZA_Inspection_Results_Header> GetZoneRecord(string zone, int weekOfYear, string year)
        {
            await InitializeStore().ConfigureAwait(false);
            // Globals.user is dereferenced here, so a user must be signed in before this runs.
            var rows = await Table.Where(r => r.HZ_Site.ToUpper().Trim() == Globals.user.HZ_Site.ToUpper().Trim() &&
                                              r.HZ_Zone.ToUpper().Trim() == zone.ToUpper().Trim() &&
                                              r.HZ_WeekOfYear == weekOfYear && r.HZ_Year == year)
                .ToListAsync().ConfigureAwait(false);
            // Null when no header matches; when there are duplicates, the first row the query
            // returns.
            return rows.FirstOrDefault();
        }

        public override string identifier => "HZP_SELRIZA_Inspection_Results_Header";
    }
}
