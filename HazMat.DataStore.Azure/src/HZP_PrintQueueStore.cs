using System;
using System.Threading.Tasks;
using System.Net.Http;
using Microsoft.WindowsAzure.MobileServices;
using Microsoft.WindowsAzure.MobileServices.SQLiteStore;
using Microsoft.WindowsAzure.MobileServices.Sync;
using ModernHttpClient;
using Newtonsoft.Json;

using Plugin.Connectivity;
using Plugin.Connectivity.Abstractions;
using HazMat.DataObjects;
using HazMat.DataStore.Abstractions;

namespace HazMat.DataStore.Azure
{
    /// <summary>
    /// Print jobs are written locally first and only reach the server when SyncAsync pushes them.
    /// </summary>
    public class HZP_PrintQueueStore : BaseStore<HZP_PrintQueue>, IHZP_PrintQueueStore
    {
        //Insert an item
        public override async Task<bool> InsertAsync(HZP_PrintQueue item)
        {
            //Initialize the store
            await InitializeStore().ConfigureAwait(false);

            //Insert the item
            await Table.InsertAsync(item).ConfigureAwait(false);

            // The insert only queues the job in the local store; it always reports true, and a
            // failed insert surfaces as an exception, not false.
            return true;
        }

        //Syncronize the local data store with the remote data store
        public override async Task<bool> SyncAsync()
        {
            //If there is no internet connection, stop
            if (!CrossConnectivity.Current.IsConnected)
            {
                // Offline, nothing is pushed and the caller gets false, so queued jobs stay local
                // until a later call.
                return false;
            }

            // Any failure during initialization or push is turned into false, so callers must
            // check the result rather than catch.
            try
            {
                //Initialize the store
                await InitializeStore().ConfigureAwait(false);

                //Push local stuff to the remote table
                await StoreManager.MobileService.SyncContext.PushAsync().ConfigureAwait(false);
            }
            catch (Exception ex)
            {
                return false;
            }

            return true;
        }

        //Return the identifier name
        public override string identifier
        {
            // This identifier ends in "Store", unlike the other stores' identifiers.
            get { return "HZP_PrintQueueStore"; }
        }

    }
}
