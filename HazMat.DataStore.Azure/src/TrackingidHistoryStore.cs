/*
 * Pushes queued tracking-ID history changes to the server through the shared sync context. It
 * reports true only when the device is connected and both initialization and push complete without
 * an exception.
 */
using System;
using System.Threading.Tasks;
using HazMat.DataObjects;
using Microsoft.WindowsAzure.MobileServices;
using Microsoft.WindowsAzure.MobileServices.Sync;
using Plugin.Connectivity;
using HazMat.DataStore.Abstractions;

namespace HazMat.DataStore.Azure
{
    public class TrackingidHistoryStore : BaseStore<HZP_TrackingID_History>, ITrackingIDHistoryStore
    {
        public override async Task<bool> SyncAsync()
        {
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
                // Any exception from initialization or push yields false instead of reaching the
                // caller.
                return false;
            }

            return true;
        }

        public override string identifier => "HZP_TrackingID_History";
    }
}
