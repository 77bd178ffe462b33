/*
 * Reads zone-to-waste cross-reference rows from the local table inherited from BaseStore, pulling
 * the latest data first when asked. One method returns every row; the other keeps only rows for
 * the current user's site and a given zone. Each read initializes the store before any pull or
 * query.
 */
using System.Threading.Tasks;
using HazMat.DataObjects;
using HazMat.DataStore.Abstractions;
using System.Collections.Generic;
using System.Linq;
using HazMat.Utils;
using HazMat.Utils.Helpers;

namespace HazMat.DataStore.Azure
{
    public class XRef_Zone_WasteStore : BaseStore<HZP_XRef_Zone_Waste>, IXRef_Zone_WasteStore
    {
        public override async Task<IEnumerable<HZP_XRef_Zone_Waste>> GetItemsAsync(bool forceRefresh = true)
        {
            await InitializeStore().ConfigureAwait(false);

            // The default is true, so callers that omit the argument always pull before reading.
            if (forceRefresh)
            {
                await PullLatestAsync().ConfigureAwait(false);
            }

            return await Table.ToListAsync().ConfigureAwait(false);
        }

        public async Task<IEnumerable<HZP_XRef_Zone_Waste>> GetItemsForZoneAsync(bool force, string zone)
        {
            await InitializeStore().ConfigureAwait(false);
            if (force)
            { await PullLatestAsync().ConfigureAwait(false); }

            // Site and zone are compared without regard to case or surrounding spaces, so " zone
            // a" matches "ZONE A".
            return await Table.Where(zw => (zw.HZ_Site.ToUpper().Trim() == Globals.user.HZ_Site.ToUpper().Trim()) && (zw.HZ_Zone.ToUpper().Trim() == zone.ToUpper().Trim())).ToListAsync().ConfigureAwait(false);

        }

        public override string identifier
        {
            get { return @"XRef_Zone_Waste"; }
        }
    }
}
