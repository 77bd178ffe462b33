/*
 * Reads HZP_Department records from the Mobile Apps table that BaseStore exposes as Table, always
 * sorted by HZ_Description. Only GetItemsAsync initializes the store and, by default, pulls from
 * the server before querying.
 */
using System;
using System.Collections.Generic;
using System.Linq;

using Microsoft.WindowsAzure.MobileServices;
using System.Threading.Tasks;

namespace HazMat.DataStore.Azure
{
    using DataObjects;

    public class HZP_DepartmentStore : BaseStore<HZP_Department>, DataStore.Abstractions.IHZP_DepartmentStore
    {
        public override async Task<IEnumerable<HZP_Department>> GetItemsAsync(bool forceRefresh = true)
        {
            await InitializeStore().ConfigureAwait(false);
            // Passing false skips the pull and returns whatever is already in the table.
            if (forceRefresh)
                await PullLatestAsync().ConfigureAwait(false);

            return (await Table
                .OrderBy(w => w.HZ_Description)
                .ToListAsync().ConfigureAwait(false));
        }

        public async Task<HZP_Department> GetDepartmentByName(string depart)
        {
            // Stored HZ_Dept is upper-cased and trimmed but the argument is only upper-cased, so
            // stored "lab " matches "Lab" but not "Lab ". Returns null when nothing matches.
            return (await Table
				.Where(z => z.HZ_Dept.ToUpper().Trim() == depart.ToUpper())
                .OrderBy(w => w.HZ_Description)
                .ToListAsync().ConfigureAwait(false)
                ).FirstOrDefault();
        }

        public async Task<IEnumerable<HZP_Department>> GetItemsForSiteAsync(string site)
        {
            return (await Table
				.Where(z => z.HZ_Site.ToUpper().Trim() == site.ToUpper())
                .OrderBy(w => w.HZ_Description)
                .ToListAsync().ConfigureAwait(false));
        }

        public override string identifier
        {
            get { return "HZP_Department"; }
        }
    }
}
