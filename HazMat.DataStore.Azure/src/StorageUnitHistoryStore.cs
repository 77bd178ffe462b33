/*
 * Keeps a local table of storage unit history records in step with the Azure Mobile Apps backend.
 * SyncAsync pushes pending local changes when the device is online. GetStorageUnitHistoryForUnit
 * pulls matching records into the local table, then reads them back. Both call InitializeStore
 * first.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using HazMat.DataObjects;
using HazMat.DataStore.Abstractions;
using HazMat.Utils.Helpers;
using Plugin.Connectivity;
using Microsoft.WindowsAzure.MobileServices;

using Microsoft.WindowsAzure.MobileServices.SQLiteStore;
using Microsoft.WindowsAzure.MobileServices.Sync;

namespace HazMat.DataStore.Azure
{
    public class StorageUnitHistoryStore : BaseStore<HZP_Storage_Unit_History>, IStorageUnitHistoryStore
    {
        public override async Task<bool> SyncAsync()
        {

            // With no connection it reports false without pushing anything.
            if (!CrossConnectivity.Current.IsConnected)
            {
                return false;
            }
         
            try
            {
                await InitializeStore().ConfigureAwait(false);
                await StoreManager.MobileService.SyncContext.PushAsync().ConfigureAwait(false);

              
            }
            catch (Exception)
            {
                                
                // Any exception from initialization or the push is reported as false.
                return false;
            }

            return true;
        }

        public async Task<IEnumerable<HZP_Storage_Unit_History>> GetStorageUnitHistoryForUnit(String Unit)
        {
            await InitializeStore().ConfigureAwait(false);

            // The unit match ignores case and surrounding spaces, so " u12 " matches "U12".
            await Table.PullAsync("", Table.CreateQuery().Take(1).Where(u => u.HZ_Unit.ToUpper().Trim() == Unit.ToUpper().Trim()).OrderByDescending(u => u.HZ_TransGroupID), new PullOptions() { MaxPageSize = Globals.MaxRows }).ConfigureAwait(false);

            // Reads the local table, so matching records pulled earlier are returned as well.
            var items = await Table.Where(u => u.HZ_Unit.ToUpper().Trim() == Unit.ToUpper().Trim()).OrderBy(h=>h.HZ_Unit).ToListAsync().ConfigureAwait(false);


            // Results come back ascending by HZ_TransGroupID.
            var returnItem = items.OrderBy(u => u.HZ_TransGroupID).ToList();

            return returnItem;

        }

        public override string identifier
        {
            get { return @"HZP_Storage_Unit_History"; }
        }
    }
}
