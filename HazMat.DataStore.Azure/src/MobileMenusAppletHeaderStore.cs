/*
 * Reads applet header records from Table, sorted by display name: either all rows or only the rows
 * for one main menu. Each read awaits InitializeStore and then, when forceRefresh is true,
 * PullLatestAsync before it queries.
 */
using HazMat.DataObjects;
using HazMat.DataStore.Abstractions;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;

namespace HazMat.DataStore.Azure
{
    public class MobileMenusAppletHeaderStore : BaseStore<HZP_MobileMenusAppletHeader>, IMobileMenusAppletHeaderStore
    {
        public async override Task<IEnumerable<HZP_MobileMenusAppletHeader>> GetItemsAsync(bool forceRefresh = true)
        {
            await InitializeStore().ConfigureAwait(false);

            if (forceRefresh)
                await PullLatestAsync().ConfigureAwait(false);

            var items = await Table.OrderBy(m => m.HZ_AppDisplayName).ToListAsync().ConfigureAwait(false);

            return items;
        }

        public async Task<IEnumerable<HZP_MobileMenusAppletHeader>> GetMobileMenusAppletHeaderByMainMenu(bool forceRefresh, string Menu)
        {
            await InitializeStore().ConfigureAwait(false);

            if (forceRefresh)
                await PullLatestAsync().ConfigureAwait(false);

            // HZ_MenuName is trimmed but Menu is not, so a Menu with surrounding spaces matches
            // nothing.
            List<HZP_MobileMenusAppletHeader> items = await Table.OrderBy(m => m.HZ_AppDisplayName).Where(a => a.HZ_MenuName.Trim() == Menu).ToListAsync().ConfigureAwait(false);


            // Returned items
            if (!forceRefresh)
                if (items.Count == 0)
                {
                    await PullLatestAsync().ConfigureAwait(false);
                    items = await Table.OrderBy(m => m.HZ_AppDisplayName).Where(a => a.HZ_MenuName.Trim() == Menu).ToListAsync().ConfigureAwait(false);
                }

            return items;
        }

        public override string identifier
        {
            get { return "MobileMenusAppletHeader"; }
        }
    }
}
