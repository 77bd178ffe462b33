/*
 * Returns zone records from the inherited Table, filtered to one site by an upper-cased, trimmed
 * comparison and sorted by description. Only GetItemsAsync initializes the store and can pull the
 * latest data first; the other two queries read Table as it stands.
 */
using HazMat.DataObjects;
using HazMat.DataStore.Abstractions;
using HazMat.Utils.Helpers;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;

namespace HazMat.DataStore.Azure
{
    public class ZoneStore : BaseStore<HZP_Zone>, IZoneStore
    {
        public override async Task<IEnumerable<HZP_Zone>> GetItemsAsync(bool forceRefresh = true)
        {
            await InitializeStore().ConfigureAwait(false);

            // The default of true pulls remote changes before the local query; passing false reads
            // only what is already stored.
            if (forceRefresh)
                await PullLatestAsync().ConfigureAwait(false);

            return await Table.Where(z => z.HZ_Site.ToUpper().Trim() == Globals.user.HZ_Site.ToUpper().Trim())
                .OrderBy(z => z.HZ_Description)
                .ToListAsync()
                .ConfigureAwait(false);
        }

        public async Task<IEnumerable<HZP_Zone>> GetZoneByString(string zone)
        {
            // A zone matches only if both its zone code and its site equal the inputs, ignoring
            // case and surrounding spaces.
            return await Table
                .Where(z => z.HZ_Zone.ToUpper().Trim() == zone.ToString().ToUpper().Trim() &&
                    z.HZ_Site.ToUpper().Trim() == Globals.user.HZ_Site.ToUpper().Trim())
                .OrderBy(z => z.HZ_Description).ToListAsync()
                .ConfigureAwait(false);
        }

        public override string identifier
        {
            get
            {
                return "Zones";
            }
        }

        /// <summary>
        /// Filters by the given site instead of the signed-in user's site.
        /// </summary>
        public async Task<IEnumerable<HZP_Zone>> GetItemsForSiteAsync(string site)
        {
            return await Table
                .Where(p => p.HZ_Site.ToUpper().Trim() == site.ToUpper().Trim())
                .OrderBy(z => z.HZ_Description)
                .ToListAsync()
                .ConfigureAwait(false);
        }
    }
}
