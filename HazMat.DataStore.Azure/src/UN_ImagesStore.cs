/*
 * Reads UN image records from the inherited Table, awaiting InitializeStore before each query and
 * calling PullLatestAsync beforehand only when forceRefresh is true. GetItemsAsync refreshes by
 * default, while GetByImageID reads without refreshing unless asked.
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
    public class UN_ImagesStore : BaseStore<HZT_UN_Images>, IUN_ImagesStore
    {
        public override async Task<IEnumerable<HZT_UN_Images>> GetItemsAsync(bool forceRefresh = true)
        {
            await InitializeStore().ConfigureAwait(false);

            if (forceRefresh)
            {
                await PullLatestAsync().ConfigureAwait(false);
            }

            // No ordering is applied, so rows come back in whatever order Table yields them.
            return await Table.ToListAsync().ConfigureAwait(false);
        }

        public override string identifier
        {
            get { return "UN_Images"; }
        }

        public async Task<IEnumerable<HZT_UN_Images>> GetByImageID(string imageID, bool forceRefresh = false)
        {
            await InitializeStore().ConfigureAwait(false);

            if (forceRefresh)
            {
                await PullLatestAsync().ConfigureAwait(false);
            }

            // Upper-casing and trimming both sides makes the ID match ignore case and surrounding
            // spaces, so " ab1" matches "AB1 ".
            return await Table.Where(u => u.HZ_Imageid.ToUpper().Trim() == imageID.ToUpper().Trim()).ToListAsync().ConfigureAwait(false);
        }
    }
}
