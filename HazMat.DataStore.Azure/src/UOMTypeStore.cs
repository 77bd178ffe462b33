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
    /// Local store of unit types; lists them sorted by HZ_Description or finds one by unit code.
    /// </summary>
    public class UOMTypeStore : BaseStore<HZT_UOM_Types>, IUOMTypeStore
    {
        //this method handles pulling all records in table
        public async override Task<IEnumerable<HZT_UOM_Types>> GetItemsAsync(bool forceRefresh = true)
        {
            //start database store if not done so
            await InitializeStore().ConfigureAwait(false);
            //check if this is to be done in every call
            if (forceRefresh)
                await PullLatestAsync().ConfigureAwait(false);
            //return an ordered list of uom types read from azure
            return await Table.OrderBy(w => w.HZ_Description).ToListAsync().ConfigureAwait(false);
        }

        /// <summary>
        /// Matches the unit code ignoring case and surrounding spaces, reading only local data with
        /// no pull. With no OrderBy, which of several matches comes back is not fixed.
        /// </summary>
        public async Task<HZT_UOM_Types> GetItem(string uom)
        {
            //check our database, if not created, then create
            await InitializeStore().ConfigureAwait(false);

            //we call our table and filter out information we want, using a lambda expression.
            //compares what's in AzureTable with input for uom and filters out information we want
            var items = await Table.Where(u => u.HZ_UOM.ToUpper().Trim() == uom.ToUpper().Trim()).ToListAsync().ConfigureAwait(false);

            return items.FirstOrDefault();
        }

        /// <summary>
        /// Unlike the other stores, this name differs from the type name HZT_UOM_Types.
        /// </summary>
        public override string identifier { get { return "UOM_Types"; } }
    }
}
