using HazMat.DataObjects;
using HazMat.DataStore.Abstractions;
using Microsoft.WindowsAzure.MobileServices.Sync;
using Plugin.DeviceInfo;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using Xamarin.Forms;
using HazMat.Utils;

namespace HazMat.DataStore.Azure
{
    ///<summary>
    ///The Abstraction class reference to HZT_LabSmall_Containers Class.
    ///</summary> 
    public class LabSmallContainersStore : BaseStore<HZT_LabSmall_Containers>, 
                          ILabSmallContainersStore
    {
        /// <summary>
        /// The identifier used for storing items
        /// </summary>
        public override string identifier 
        {
            get
            {
                // Unlike the other stores, this name differs from the data type name
                // HZT_LabSmall_Containers. Changing it to match the type would point the store at
                // a different name.
                return "LabSmallContainers";
            }
        }

        /// <summary>
        /// Unserlying Constructor for CS to pickup the identifier when referencing the HZT_LabSmall_Containers from Abstraction Class.
        /// </summary>
        public LabSmallContainersStore() : base()
        {
        }

        /// <summary>
        /// This will call the local SQLite store.
        /// </summary>
        /// <param name="forceRefresh">Whether to pull the latest items before reading the local store.</param>
        /// <returns></returns>
        public override async Task<IEnumerable<HZT_LabSmall_Containers>> GetItemsAsync(bool forceRefresh = true)
        {
            // The local store is set up before any pull or read, since both of those steps use it.
            // ConfigureAwait(false) lets the rest of the method continue off the UI thread.
            await InitializeStore().ConfigureAwait(false);

            // forceRefresh defaults to true, so a call with no argument always pulls first. Pass
            // false to read only what is already stored locally.
            if (forceRefresh)
                await PullLatestAsync().ConfigureAwait(false);

            // Sorting runs in the store query, so callers always get items ordered by
            // HZ_Description. An empty table yields an empty list rather than null.
            var items = await Table
                .OrderBy(l => l.HZ_Description)
                .ToListAsync().ConfigureAwait(false);

            return items;
        }
    }
}
