/*
 * Reads UN hazard class records from the inherited Table, awaiting InitializeStore before every
 * query and calling PullLatestAsync first only when forceRefresh is true. GetItemsAsync defaults
 * to refreshing, while GetByHazardClass defaults to reading without it.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net.Http;
using System.Threading.Tasks;

using Microsoft.WindowsAzure.MobileServices;
using Microsoft.WindowsAzure.MobileServices.Sync;

using HazMatDLL;
using HazMat.DataObjects;
using HazMat.DataStore.Abstractions;

namespace HazMat.DataStore.Azure
{
    public class UN_Hazard_ClassesStore : BaseStore<HZP_UN_Hazard_Classes>, IUN_Hazard_ClassesStore
    {
        public override async Task<IEnumerable<HZP_UN_Hazard_Classes>> GetItemsAsync(bool forceRefresh = true)
        {
            await InitializeStore().ConfigureAwait(false);

            if (forceRefresh)
            {
                await PullLatestAsync().ConfigureAwait(false);
            }

            // Results come back in ascending HZ_Description order.
            return await Table.OrderBy(h => h.HZ_Description).ToListAsync().ConfigureAwait(false);
        }

        public override string identifier
        {
            get { return "UN_Hazard_Classes"; }
        }

        public async Task<IEnumerable<HZP_UN_Hazard_Classes>> GetByHazardClass(string hazardClass, bool forceRefresh = false)
        {
            await InitializeStore().ConfigureAwait(false);

            if (forceRefresh)
            {
                await PullLatestAsync().ConfigureAwait(false);
            }

            // Both sides are upper-cased and trimmed, so the match ignores case and surrounding
            // spaces; for example " ii " matches a stored "II ".
            return await Table.Where(u => u.HZ_HazardClass.ToUpper().Trim() == hazardClass.ToUpper().Trim()).ToListAsync().ConfigureAwait(false);
        }
    }
}
