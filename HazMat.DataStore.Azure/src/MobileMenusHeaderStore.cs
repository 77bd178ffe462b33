/*
 * Reads all main menu header records from Table, sorted by menu name, after awaiting
 * InitializeStore and, when forceRefresh is true (the default), PullLatestAsync.
 */
using HazMat.DataObjects;
using HazMat.DataStore.Abstractions;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;

namespace HazMat.DataStore.Azure
{
    public class MobileMenusHeaderStore : BaseStore<HZP_MobileMenusHeader>, IMobileMenusHeaderStore
    {
        public async override Task<IEnumerable<HZP_MobileMenusHeader>> GetItemsAsync(bool forceRefresh = true)
        {
            await InitializeStore().ConfigureAwait(false);

            // Passing false skips the pull, so the result reflects only what Table already holds.
            if (forceRefresh)
                await PullLatestAsync().ConfigureAwait(false);

            var items = await Table.OrderBy(m => m.HZ_MenuName).ToListAsync().ConfigureAwait(false);

            return items;
        }

        public override string identifier
        {
            get { return "MobileMenusHeader"; }
        }
    }
}
