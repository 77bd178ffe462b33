/*
 * Reads shipping-ID records from the store's table, filtered against the current user's site in
 * Globals.user. Each query awaits InitializeStore before touching Table, and results come back as
 * fully materialized lists.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using HazMat.DataObjects;
using HazMat.DataStore.Abstractions;
using HazMat.Utils.Helpers;


namespace HazMat.DataStore.Azure
{
    /// <summary>
    /// Data store for shipping ID entities.
    /// </summary>
    public class HZP_ShippingIDsStore : BaseStore<HZP_ShippingIDs>, IHZP_ShippingIDsStore
    {
        /// <summary>
        /// Overrides the identifier for synchronization.
        /// </summary>
        public override string identifier => "HZP_ShippingIDs";

        /// <summary>
        /// Declared with new, so it hides a base GetShipments rather than overriding it; returns
        /// records produced at the user's site whose shipped time is still null, compared
        /// case-insensitively.
        /// </summary>
        public async new Task<IEnumerable<HZP_ShippingIDs>> GetShipments()
        {
            await this.InitializeStore().ConfigureAwait(false);

            List<HZP_ShippingIDs> items = await this.Table.Where(u =>
                u.HZ_ProducingSite.ToUpper().Trim() == Globals.user.HZ_Site.ToUpper()
                && u.HZ_DateTimeShipped == null ).ToListAsync().ConfigureAwait(false);

            return items;
        }

        public async Task<IEnumerable<HZP_ShippingIDs>> GetShipingIDByString(string id)
        {
            await this.InitializeStore().ConfigureAwait(false);

            // Matching ignores case, and more than one record may share an ID, hence a list.
            List<HZP_ShippingIDs> items = await this.Table.Where(u =>
                u.HZ_ShippingID.ToUpper().Trim() == id.ToUpper()).ToListAsync().ConfigureAwait(false);

            return items;
        }

        /// <summary>
        /// Retrieves the records of Inter-Site Transfers that are 
        /// not yet received at the current site/location.
        /// </summary>
        /// <returns>filtered HZP_ShippingIDs</returns>
        public async Task<IEnumerable<HZP_ShippingIDs>> GetShippedInterSitesNotYetReceived(bool forceRefresh = false)
        {
            await this.InitializeStore().ConfigureAwait(false);

            // With forceRefresh, PullLatestAsync completes before filtering; otherwise only the
            // table's existing contents are searched.
            if (forceRefresh)

                await this.PullLatestAsync().ConfigureAwait(false);

            // Keeps type "T" records addressed to this site that have shipped but lack a received
            // time.
            var items = await this.Table.Where(s => s.HZ_ShipmentType == "T"
              && s.HZ_SiteReceived.ToUpper()
              .Trim() == Globals.user.HZ_Site.ToUpper()
              && s.HZ_DateTimeShipped != null 
              && s.HZ_DateTimeReceived == null).ToListAsync()
                       .ConfigureAwait(false);
            return items;
        }
    }
}
