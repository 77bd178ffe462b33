using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using HazMat.DataObjects;
using HazMat.DataStore.Abstractions;
using HazMat.Utils.Helpers;

namespace HazMat.DataStore.Azure
{
    /// <summary>
    /// The units counted in a zone by a cycle count.
    /// </summary>
    public class HZP_CycleCountDetailStore : BaseStore<HZP_CycleCountDetail>, IHZP_CycleCountDetailStore
    {
        /// <summary>
        /// The counts of the zone not yet committed.
        /// </summary>
        public async Task<IEnumerable<HZP_CycleCountDetail>> GetAllRecordsForZone(string zone)
        {
            await InitializeStore().ConfigureAwait(false);
            return await Table.Where(c => c.HZ_Site.ToUpper().Trim() == Globals.user.HZ_Site.ToUpper().Trim() &&
                                          c.HZ_Zone.ToUpper().Trim() == zone.ToUpper().Trim() &&
                                          c.HZ_DateCommitted == null)
                .ToListAsync().ConfigureAwait(false);
        }

        /// <summary>
        /// The counts of the unit not yet committed.
        /// </summary>
        public async Task<IEnumerable<HZP_CycleCountDetail>> GetCycleCountForUnit(string unit)
        {
            await InitializeStore().ConfigureAwait(false);
            return await Table.Where(c => c.HZ_Unit.ToUpper().Trim() == unit.ToUpper().Trim() && c.HZ_DateCommitted == null)
                .ToListAsync().ConfigureAwait(false);
        }

        public override string identifier => "HZP_CycleCountDetail";
    }
}
