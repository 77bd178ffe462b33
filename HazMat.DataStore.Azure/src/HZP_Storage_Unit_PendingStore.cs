/*
 * Returns pending storage-unit records for one unit code from the local sync table, pulling from
 * the server only when a refresh is requested and nothing is held locally.
 */
using HazMat.DataObjects;
using HazMat.DataStore.Abstractions;
using HazMat.Utils.Helpers;
using Microsoft.WindowsAzure.MobileServices;
using Microsoft.WindowsAzure.MobileServices.Sync;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;

namespace HazMat.DataStore.Azure
{
    public class HZP_Storage_Unit_PendingStore : BaseStore<HZP_Storage_Unit_Pending>, IHZP_Storage_Unit_PendingStore
    {
        /// <summary>
        /// The store's identifier is the record type's name.
        /// </summary>
        public override string identifier
        {
            get
            {
                return nameof(HZP_Storage_Unit_Pending);
            }
        }
        public async Task<IEnumerable<HZP_Storage_Unit_Pending>> GetPendingUnitsByUnitID(bool forceRefresh = false, string Unit = "")
        {
            await InitializeStore().ConfigureAwait(false);
            // The match ignores case and surrounding spaces, so " ab1" finds "AB1".
            var test = await Table.Where(u => u.HZ_Unit.ToUpper().Trim() == Unit.ToUpper().Trim()).OrderBy(h => h.HZ_Unit).ToListAsync().ConfigureAwait(false);
            if (forceRefresh && test.Count<=0)
            {
                // The unit code serves as the pull's query ID, so each unit keeps its own
                // incremental sync position; pages are capped at Globals.MaxRows.
                await Table
                    .PullAsync(Unit, Table.CreateQuery().Where(u => u.HZ_Unit.ToUpper().Trim() == Unit.ToUpper().Trim()), new PullOptions { MaxPageSize = Globals.MaxRows }).ConfigureAwait(false);

                // The table is read again so that the pulled rows are returned with the same
                // filter and order as the local path.
                var _newEventItems = await Table.Where(u => u.HZ_Unit.ToUpper().Trim() == Unit.ToUpper().Trim()).OrderBy(h => h.HZ_Unit).ToListAsync().ConfigureAwait(false);
                return _newEventItems;
            }
            return test;
        }
    }
}
