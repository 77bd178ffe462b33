using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using Microsoft.WindowsAzure.MobileServices;
using HazMat.DataStore.Abstractions;
using HazMat.DataObjects;

namespace HazMat.DataStore.Azure
{
    /// <summary>
    /// Local store of nuclides, read from the synced table named by identifier; GetItemsAsync lists
    /// them sorted by HZ_Desc and GetItemsByNameAsync finds one by symbol.
    /// </summary>
    public class Nuclide_ListStore : BaseStore<HZT_Nuclide_List>, INuclide_ListStore
    {
        //this method handles pulling all records in table
        public async override Task<IEnumerable<HZT_Nuclide_List>> GetItemsAsync(bool forceRefresh = true)
        {
            //call base initial DB Store on first implementation
            await InitializeStore().ConfigureAwait(false);
            //check to see if pull latest record should be based on forceRefresh
            //pull to check to see if there is any new records that have been added online
            if (forceRefresh)
                await PullLatestAsync().ConfigureAwait(false);
            //return a list of all Nuclide_ListStore materials in database and order by description
            return await Table.OrderBy(n => n.HZ_Desc).ToListAsync().ConfigureAwait(false);
        }

        /// <summary>
        /// Symbols match ignoring case and surrounding spaces, so " cs-137" finds "CS-137". Only
        /// the local table is read, with no pull, so a nuclide added online shows up only after a
        /// GetItemsAsync refresh. Returns null when nothing matches; if several match, the one
        /// first by HZ_Desc wins.
        /// </summary>
        public async Task<HZT_Nuclide_List> GetItemsByNameAsync(string nuclide)
        {
            // run initial database store if not already created
            await InitializeStore().ConfigureAwait(false);
            //call to our table object, set by constructor in baseStore method
            //then perform a comparison to return a match for Nuclide in our table
            //the match will be used to fill details on the Nuclide_List page in app
            var items = await Table
                .Where(n => n.HZ_Nuclide.ToUpper().Trim() == nuclide.ToUpper().Trim())
                .OrderBy(n => n.HZ_Desc)
                .ToListAsync().ConfigureAwait(false);
            
            //also return first or null value if there's no value in our list
            return items.FirstOrDefault();
        }

        /// <summary>
        /// This name picks the local table the store reads and syncs, so changing it points the
        /// store at a different table.
        /// </summary>
        public override string identifier { get { return "HZT_Nuclide_List"; } }
    }
}
