/*
 * Keeps storage-unit history records in the offline sync table: inserts are written locally, a
 * storage unit's history is refreshed from the server and then read back locally, and SyncAsync
 * pushes pending local changes when a connection exists. Each public method awaits InitializeStore
 * before touching Table.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using HazMat.DataObjects;
using Microsoft.WindowsAzure.MobileServices;
using Microsoft.WindowsAzure.MobileServices.Sync;
using Plugin.Connectivity;
using HazMat.DataStore.Abstractions;
using HazMat.Utils.Helpers;

namespace HazMat.DataStore.Azure
{
    public class SystemHistoryStore : BaseStore<HZP_System_History>, ISystemHistoryStore
    {
        /// <summary>
        /// Returns true whenever the local insert does not throw; the record reaches the server
        /// only on a later push.
        /// </summary>
        public override async Task<bool> InsertAsync(HZP_System_History item)
        {
            await InitializeStore().ConfigureAwait(false);
            await Table.InsertAsync(item).ConfigureAwait(false);
            return true;
        }

        public async Task<IEnumerable<HZP_System_History>> GetStorageUnitHistory(
            string StorageUnit)
        {
            await InitializeStore().ConfigureAwait(false);

            //use a delta query to pull items from the server
            try
            {
                await Table.PullAsync(StorageUnit,
                    Table.CreateQuery().Where(h => h.HZ_InUnit.ToUpper().Trim() == 
                        StorageUnit.ToUpper().Trim()),
                    new PullOptions() { MaxPageSize = Globals.MaxRows }
                ).ConfigureAwait(false);
            }
            catch (Exception)
            {
            }

            // Matches ignore case and surrounding spaces, so " ab1 " finds rows stored as "AB1".
            // This local read runs even when the pull above failed.
            return await Table.Where(h => h.HZ_InUnit.ToUpper().Trim() == 
                    StorageUnit.ToUpper().Trim()).ToListAsync().ConfigureAwait(false);
        }

        public override async Task<bool> SyncAsync()
        {
            if (!CrossConnectivity.Current.IsConnected)
            {
                return false;
            }

            try
            {
                await InitializeStore().ConfigureAwait(false);
                // Pushes the sync context's pending operations, which are not limited to this
                // table.
                await StoreManager.MobileService.SyncContext.PushAsync().ConfigureAwait(false);
            }
            catch (Exception)
            {
                return false;
            }

            return true;
        }

        public override string identifier => "SystemHistoryStore";
    }
}
