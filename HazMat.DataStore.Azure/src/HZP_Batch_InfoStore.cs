/*
 * Reads batch records by site, batch number or batch-number prefix through a generic base store
 * that supplies Table, InitializeStore and PullLatestAsync. Each query initializes the store,
 * then, when forceRefresh is set, awaits a pull of the latest data before filtering Table and
 * materializing the matches into a list.
 */
using HazMat.DataObjects;
using HazMat.DataStore.Azure;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using Xamarin.Forms;
using HazMat.Utils;
using System.Linq.Expressions;

namespace HazMat.DataStore.Azure
{
    public class HZP_Batch_InfoStore : BaseStore<HZP_Batch_Info>, HazMat.DataStore.Abstractions.IHZP_Batch_InfoStore
    {
        public override string identifier => "HZP_Batch_Info";
        public async Task<IEnumerable<HZP_Batch_Info>> GetBatchesForSite(string siteID, bool includeCompleted = false,
                                                                       bool forceRefresh = false)
        {
            await InitializeStore().ConfigureAwait(false);
            if (forceRefresh)
            {
                // The pull is awaited before the query, so the filter below sees the refreshed
                // rows.
                var result = await PullLatestAsync().ConfigureAwait(false);
            }

            List<HZP_Batch_Info> all = null;
            if (includeCompleted)
            {
                    // Both sides are upper-cased and trimmed, so a site " ab1" matches "AB1".
                    all = await Table.Where(u => u.HZ_Site.ToUpper().Trim() == siteID.ToUpper().Trim()).ToListAsync().ConfigureAwait(false);
            }
            else
            {
                    // Without includeCompleted, only batches whose HZ_DateTimeCompleted is null
                    // are returned.
                    all = await Table.Where(u => (u.HZ_Site.ToUpper().Trim() == siteID.ToUpper().Trim() && 
                                                u.HZ_DateTimeCompleted == null)).ToListAsync().ConfigureAwait(false);
            }
            return all;

        }

 
        public async Task<IEnumerable<HZP_Batch_Info>> GetBatchByBatchNo(string batchNo, bool forceRefresh = false)
        {
            await InitializeStore().ConfigureAwait(false);
            if (forceRefresh)
            {
                var result = await PullLatestAsync().ConfigureAwait(false);
            }

            
            // Returns every row with a matching number, or an empty list when none matches.
            var list = await Table.Where(u => u.HZ_BatchNo.ToUpper().Trim() == batchNo.ToUpper().Trim()).ToListAsync().ConfigureAwait(false);
           
            return list;

        }
        public async Task<IEnumerable<HZP_Batch_Info>> GetBatchesBeginningWithRootValue(string batchRootValue, bool forceRefresh = false)
        {
            await InitializeStore().ConfigureAwait(false);
            if (forceRefresh)
            {
                var result = await PullLatestAsync().ConfigureAwait(false);
            }

            // The stored number is upper-cased and trimmed but batchRootValue is used as given, so
            // "AB" matches "ab12 " while "ab" does not.
            var list = await Table.Where(u => u.HZ_BatchNo.ToUpper().Trim().StartsWith(batchRootValue)).ToListAsync().ConfigureAwait(false);
            return list;

        }
    }
}
