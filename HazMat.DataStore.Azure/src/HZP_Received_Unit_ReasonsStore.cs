/*
 * Lists the received-unit reason records sorted by description. It can first pull the latest data
 * from the remote store. InitializeStore is awaited before either the pull or the query runs.
 */
using System;
using System.Collections.Generic;
using System.Linq;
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
    //DataStore for HZP_Received_Unit_Reasons
    public class HZP_Received_Unit_ReasonsStore : BaseStore<HZP_Received_Unit_Reasons>, IHZP_Received_Unit_ReasonsStore
    {
        //Return the identifier name
        public override string identifier
        {
            get { return "HZP_Received_Unit_Reasons"; }
        }


        //******************************************
        //* Public Methods
        //******************************************
        #region Public Methods
        //Get items
        public override async Task<IEnumerable<HZP_Received_Unit_Reasons>> GetItemsAsync(bool forceRefresh = true)
        {
            //Initialize the store
            await InitializeStore().ConfigureAwait(false);
            // forceRefresh defaults to true, so a caller that passes nothing always triggers the
            // pull. Passing false skips the pull and reads the table as it stands.
            if (forceRefresh)
            {
                await PullLatestAsync().ConfigureAwait(false);
            }

            //Query the table
            var items = await Table.OrderBy(h => h.HZ_Description).ToListAsync().ConfigureAwait(false);
            // The rows are in ascending HZ_Description order, and an empty table gives an empty
            // list.
            return items;

        }

        #endregion

    }
}
