using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using HazMat.DataObjects;
using HazMat.DataStore.Abstractions;
using HazMat.Utils.Helpers;

namespace HazMat.DataStore.Azure
{
    /// <summary>
    /// One header per cycle count of a zone: open until it is committed.
    /// </summary>
    public class HZP_CycleCountHeaderStore : BaseStore<HZP_CycleCountHeader>, IHZP_CycleCountHeaderStore
    {
        /// <summary>
        /// The open count of the zone, if any.
        /// </summary>
        public async Task<HZP_CycleCountHeader> GetZoneRecord(string zone)
        {
            await InitializeStore().ConfigureAwait(false);
            var rows = await Table.Where(c => c.HZ_Site.ToUpper().Trim() == Globals.user.HZ_Site.ToUpper().Trim() &&
                                              c.HZ_Zone.ToUpper().Trim() == zone.ToUpper().Trim() &&
                                              c.HZ_CommitDate == null)
                .OrderByDescending(c => c.HZ_StartDate).ToListAsync().ConfigureAwait(false);
            return rows.FirstOrDefault();
        }

        /// <summary>
        /// The last committed count of the zone, if any.
        /// </summary>
        public async Task<HZP_CycleCountHeader> GetZoneCompletedRecord(string zone)
        {
            await InitializeStore().ConfigureAwait(false);
            var rows = await Table.Where(c => c.HZ_Site.ToUpper().Trim() == Globals.user.HZ_Site.ToUpper().Trim() &&
                                              c.HZ_Zone.ToUpper().Trim() == zone.ToUpper().Trim() &&
                                              c.HZ_CommitDate != null)
                .OrderByDescending(c => c.HZ_CommitDate).ToListAsync().ConfigureAwait(false);
            return rows.FirstOrDefault();
        }

        public override string identifier => "HZP_CycleCountHeader";
    }
}
