/*
 * Serves printer lists for the current user's site, optionally narrowed by zone, and looks up
 * printers by site and printer code. Each query first awaits InitializeStore from the base store
 * and then filters Table. Only GetItemsAsync can call PullLatestAsync before querying. The
 * site-based queries read Globals.user.HZ_Site, so a user must be set before they run.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using HazMat.DataStore.Abstractions;
using Microsoft.WindowsAzure.MobileServices;
using Microsoft.WindowsAzure.MobileServices.Sync;
using Plugin.Connectivity;
using HazMat.DataObjects;
using HazMat.Utils.Helpers;

namespace HazMat.DataStore.Azure
{
    public class PrinterStore : BaseStore<HZP_Printers>, IPrinterStore
    {
        #region overrides

        /// <summary>
        /// When forceRefresh is true (the default), PullLatestAsync runs before the query. The
        /// result holds only printers with HZ_Enabled "Y" whose site matches the user's site,
        /// ignoring case and surrounding spaces, sorted by HZ_Description.
        /// </summary>
        public override async Task<IEnumerable<HZP_Printers>> GetItemsAsync(bool forceRefresh = true)
        {
            await InitializeStore().ConfigureAwait(false);

            if (forceRefresh)
            {
                await PullLatestAsync().ConfigureAwait(false);
            }

            List<HZP_Printers> printers = await Table.Where(p =>
                                                        p.HZ_Site.ToUpper().Trim() == Globals.user.HZ_Site.ToUpper().Trim() &&
                                                        p.HZ_Enabled == "Y")
                                        .OrderBy(s => s.HZ_Description)
                                        .ToListAsync().ConfigureAwait(false);

            return printers;
        }

        /// <summary>
        /// The forceRefresh argument is never read, so no pull happens here. Site is compared by
        /// upper-casing only, without trimming, while zone is both upper-cased and trimmed. The
        /// default empty zone matches only printers whose zone trims to "".
        /// </summary>
        public async Task<IEnumerable<HZP_Printers>> GetItemsByZoneAsync(bool forceRefresh = true, string zone="")
        {
            await InitializeStore().ConfigureAwait(false);

            List<HZP_Printers> printers = await Table.Where(p =>
                                                        p.HZ_Site.ToUpper() == Globals.user.HZ_Site.ToUpper() &&
                                                        p.HZ_Zone.ToUpper().Trim() == zone.ToUpper().Trim() &&
                                                        p.HZ_Enabled == "Y"
                                                     )
                                        .OrderBy(s => s.HZ_Description)
                                        .ToListAsync().ConfigureAwait(false);

            return printers;
        }

        /// <summary>
        /// Has no enabled filter and no ordering. Several rows come back if more than one record
        /// shares the site and printer, and an empty list comes back when none match.
        /// </summary>
        public async Task<IEnumerable<HZP_Printers>> GetPrinterBySiteAndPrinter(string Site, string Printer)
        {
            await InitializeStore().ConfigureAwait(false);

            List<HZP_Printers> printers = await Table.Where(p =>
                                                                p.HZ_Site.ToUpper().Trim() == Site.ToUpper().Trim() &&
                                                                p.HZ_Printer.ToUpper().Trim() == Printer.ToUpper().Trim()
                                                           )
                                                     .ToListAsync().ConfigureAwait(false);
            return printers;
        }
        #endregion

        #region properties

        public override string identifier => "Printers";

        #endregion

    }
}
