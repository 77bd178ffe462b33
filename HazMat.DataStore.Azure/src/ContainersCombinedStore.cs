/*
 * Pushes locally queued changes to the mobile service and reports success as a bool. It returns
 * false when offline, and any exception during the push also becomes false instead of being
 * thrown.
 */
using System.Threading.Tasks;
using HazMat.DataStore.Abstractions;

using System;
using Microsoft.WindowsAzure.MobileServices.Sync;
using Microsoft.WindowsAzure.MobileServices;
using Plugin.Connectivity;
using HazMat.DataObjects;

namespace HazMat.DataStore.Azure
{
    public class ContainersCombinedStore : BaseStore<ContainersCombined>, IContainersCombinedStore
    {
        public override string identifier
        {
            get { return "ContainersCombined"; }
        }

        public override async Task<bool> SyncAsync()
        {
            if (!CrossConnectivity.Current.IsConnected) { return false; }
           
                try
                {
                    await InitializeStore().ConfigureAwait(false);
                    // The sync context's PushAsync sends pending operations for every table, not
                    // just this one, and nothing is pulled here.
                    await StoreManager.MobileService.SyncContext.PushAsync().ConfigureAwait(false);
                }
                catch (System.Exception)
                {
                    return false;
                }
            
            return true;
        }
    }
}
