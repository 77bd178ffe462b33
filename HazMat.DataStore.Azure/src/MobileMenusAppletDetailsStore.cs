/*
 * Reads applet detail rows for mobile menus from the base store's Table, sorted by app display
 * name. Each query awaits store initialization, pulls the latest data only when forceRefresh is
 * true, then queries Table, either for all rows or filtered by menu and app.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using HazMat.DataStore.Abstractions;
using HazMat.DataObjects;
using HazMat.Utils;
using System.Net.Http;

namespace HazMat.DataStore.Azure
{
    public class MobileMenusAppletDetailsStore : BaseStore<HZP_MobileMenusAppletDetails>, IMobileMenusAppletDetailsStore
    {
        public override async Task<IEnumerable<HZP_MobileMenusAppletDetails>> GetItemsAsync(bool forceRefresh = false)
        {
            // Initialization must finish before Table is pulled or queried.
            await InitializeStore().ConfigureAwait(false);

            if (forceRefresh)
                await PullLatestAsync().ConfigureAwait(false);

            var tempData = new List<HZP_MobileMenusAppletDetails>();
            // The empty list created above is simply replaced by the query result.
            tempData = await Table.OrderBy(a => a.HZ_AppDisplayName).ToListAsync().ConfigureAwait(false);

            return tempData;
        }


        public async Task<IEnumerable<HZP_MobileMenusAppletDetails>> GetMobileMenusAppletDetailsByApp(bool forceRefresh, string menuItem, string app)
        {
            await InitializeStore().ConfigureAwait(false);

            if (forceRefresh)
                await PullLatestAsync().ConfigureAwait(false);


            var tempData = new List<HZP_MobileMenusAppletDetails>();
            // Both sides of the menu comparison are trimmed, but app is compared as passed, so an
            // app value with leading or trailing spaces matches no row.
            tempData = await Table.Where(a => a.HZ_MenuName.Trim() == menuItem.Trim() && a.HZ_AppDisplayName.Trim() == app).OrderBy(a => a.HZ_AppDisplayName).ToListAsync().ConfigureAwait(false);

            return tempData;
        }

        public override string identifier
        {
            get { return "MobileMenusAppletDetails"; }
        }
    }
}
