using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using HazMat.DataStore.Abstractions;
using HazMat.Utils.Helpers;
using Microsoft.WindowsAzure.MobileServices;
using Microsoft.WindowsAzure.MobileServices.Sync;
using Plugin.Connectivity;
using Xamarin.Forms;

namespace HazMat.DataStore.Azure
{
    /// <summary>
    /// Base of every table store: the local sync table of T, set up through the StoreManager, with
    /// the reads and writes that queue changes for the back end, the pull of the latest rows and
    /// the sync (push, then pull) of the table.
    /// </summary>
    public abstract class BaseStore<T> : IBaseStore<T> where T : class
    {
        IStoreManager storeManager;
        IMobileServiceSyncTable<T> table;

        /// <summary>
        /// Names the store's pulls, so each table keeps its own incremental pull.
        /// </summary>
        public abstract string identifier { get; }

        protected IMobileServiceSyncTable<T> Table => table ?? (table = StoreManager.MobileService.GetSyncTable<T>());

        public async Task InitializeStore()
        {
            if (storeManager == null)
                storeManager = DependencyService.Get<IStoreManager>();

            if (!storeManager.IsInitialized)
                await storeManager.InitializeAsync().ConfigureAwait(false);
        }

        public virtual async Task<IEnumerable<T>> GetItemsAsync(bool forceRefresh = true)
        {
            await InitializeStore().ConfigureAwait(false);
            if (forceRefresh)
                await PullLatestAsync().ConfigureAwait(false);

            return await Table.ToEnumerableAsync().ConfigureAwait(false);
        }

        public virtual async Task<bool> InsertAsync(T item)
        {
            await InitializeStore().ConfigureAwait(false);
            await Table.InsertAsync(item).ConfigureAwait(false);
            return true;
        }

        public virtual async Task<bool> UpdateAsync(T item)
        {
            await InitializeStore().ConfigureAwait(false);
            await Table.UpdateAsync(item).ConfigureAwait(false);
            return true;
        }

        public virtual async Task<bool> RemoveAsync(T item)
        {
            await InitializeStore().ConfigureAwait(false);
            await Table.DeleteAsync(item).ConfigureAwait(false);
            return true;
        }

        /// <summary>
        /// Pulls the table's rows from the back end; false when the back end cannot be reached.
        /// </summary>
        public async Task<bool> PullLatestAsync()
        {
            if (!CrossConnectivity.Current.IsConnected)
                return false;

            try
            {
                await Table.PullAsync($"all{identifier}", Table.CreateQuery(), new PullOptions { MaxPageSize = Globals.MaxRows }).ConfigureAwait(false);
            }
            catch (Exception)
            {
                return false;
            }

            return true;
        }

        /// <summary>
        /// Sends the queued changes, then pulls the latest rows.
        /// </summary>
        public virtual async Task<bool> SyncAsync()
        {
            if (!CrossConnectivity.Current.IsConnected)
                return false;

            try
            {
                await InitializeStore().ConfigureAwait(false);
                await StoreManager.MobileService.SyncContext.PushAsync().ConfigureAwait(false);
            }
            catch (Exception)
            {
                return false;
            }

            return await PullLatestAsync().ConfigureAwait(false);
        }

        /// <summary>
        /// Empties the local table, queued changes included, without telling the back end.
        /// </summary>
        public void DropTable()
        {
            if (StoreManager.MobileService == null)
                return;

            Task.Run(() => Table.PurgeAsync()).GetAwaiter().GetResult();
        }
    }
}
