/*
 * Looks up one campaign record by its campaign code, ignoring case and surrounding spaces, and
 * returns null when none matches. The store is initialized before the table is queried.
 */
using System;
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
    //DataStore for HZP_Campaigns
    public class HZP_CampaignsStore : BaseStore<HZP_Campaigns>, IHZP_CampaignsStore
    {
        //Return the identifier name
        public override string identifier
        {
            get { return "HZP_Campaigns"; }
        }


        //******************************************
        //* Public Methods
        //******************************************
        #region Public Methods
        //Get the ID for a campaign
        public async Task<HZP_Campaigns> GetByCampaignID(string campaignID)
        {
            //Initialize the store
            await InitializeStore().ConfigureAwait(false);

            //Query the table
            var items = await Table.Where(c => c.HZ_Campaign.ToUpper().Trim() == campaignID.ToUpper().Trim()).ToListAsync().ConfigureAwait(false);
            // Both sides are upper-cased and trimmed, so ' camp1 ' matches a stored 'CAMP1'. No
            // ordering is applied, so with duplicate codes the query does not fix which record
            // comes first. An empty result yields null.
            HZP_Campaigns qryItem = items.FirstOrDefault();
            return qryItem;
        }

        #endregion

    }
}
