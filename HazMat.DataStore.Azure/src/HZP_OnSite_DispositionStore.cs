/*
 * Local store for on-site disposition records built on BaseStore. SyncAsync pushes queued changes
 * to the mobile service when a connection exists, and getDispositionByIDAsync queries the local
 * table once InitializeStore has prepared it.
 */
using HazMat.DataObjects;
using HazMat.DataStore.Abstractions;
using Microsoft.WindowsAzure.MobileServices;
using Microsoft.WindowsAzure.MobileServices.SQLiteStore;
using Plugin.Connectivity;
using System;
using System.Collections.Generic;
using System.Net.Http;
using System.Threading.Tasks;

namespace HazMat.DataStore.Azure
{
    public class HZP_OnSite_DispositionStore : BaseStore<HZP_OnSite_Disposition>, IHZP_OnSite_DispositionStore
    {
        public override string identifier
        {
            get { return " HZP_OnSite_Disposition"; }
        }


        public async override Task<bool> SyncAsync()
        {
            // Returns false without touching the store when offline.
            if (!CrossConnectivity.Current.IsConnected)
                return false;

            try
            {
                await InitializeStore().ConfigureAwait(false);
                // Pushes the sync context's pending local operations; nothing is pulled here.
                await StoreManager.MobileService.SyncContext.PushAsync().ConfigureAwait(false);
            }
            catch
            {
                return false;
            }

            return true;
        }

        public async Task<List<HZP_OnSite_Disposition>> getDispositionByIDAsync(string dispositionID)
        {
            await InitializeStore().ConfigureAwait(false);

            // Only the stored ID is trimmed: stored ' ab12' matches 'AB12', but the argument 'AB12
            // ' matches nothing.
            return await Table.Where(u => u.HZ_DispositionID.ToUpper().Trim() == dispositionID.ToUpper()).ToListAsync().ConfigureAwait(false);
        }
    }
}
