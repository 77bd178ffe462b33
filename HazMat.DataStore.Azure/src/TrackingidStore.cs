/*
 * Reads tracking-ID records from a local offline-sync table, filtered by storage unit, tracking
 * ID, disposition or missing received date. Most query methods initialize the store, query the
 * local table, and if nothing matches and a refresh is requested, pull the matching rows from the
 * server in pages of Globals.MaxRows and query again. Field values are upper-cased and trimmed
 * before comparison. Three methods catch every exception and return null rather than a list.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime;
using System.Threading.Tasks;
using HazMat.DataObjects;
using Microsoft.WindowsAzure.MobileServices;
using Microsoft.WindowsAzure.MobileServices.Sync;
using HazMat.DataStore.Abstractions;
using HazMat.Utils.Helpers;

namespace HazMat.DataStore.Azure
{
    /// <summary>
    /// Table, InitializeStore and PullLatestAsync are not declared here and so come from BaseStore.
    /// </summary>
    public class TrackingidStore: BaseStore<HZP_TrackingID>, ITrackingidStore
    {
        public override async Task<IEnumerable<HZP_TrackingID>> GetItemsAsync(bool forceRefresh = true)
        {
            // The store must be initialized before Table is read or pulled.
            await this.InitializeStore ().ConfigureAwait (false);

            // forceRefresh defaults to true, so callers pull unless they pass false.
            if (forceRefresh)
                await PullLatestAsync ().ConfigureAwait (false);
            return await Table.ToListAsync().ConfigureAwait(false);
        }

        public async Task<IEnumerable<HZP_TrackingID>> GetTrackingidsForStorageUnits(List<HZP_Storage_Units> storageUnits = null, bool forceRefresh = true)
        {
            try
            {
                await InitializeStore().ConfigureAwait(false);

                var tracking = (await Table
                    .Where(t => storageUnits.Select(s => s.HZ_Unit).ToList().Contains(t.HZ_Unit.ToUpper().Trim())).ToListAsync().ConfigureAwait(false));

                // Only an empty local result triggers a pull, so rows already cached for these
                // units are returned without being refreshed.
                if (tracking.Count <= 0 && forceRefresh)
                {
                    // A null query ID makes the pull non-incremental, fetching all matching rows
                    // each time.
                    await Table.PullAsync(null, Table.CreateQuery().Where(u => storageUnits.Select(s => s.HZ_Unit).ToList()
                        .Contains(u.HZ_Unit.ToUpper().Trim())),
                        new PullOptions { MaxPageSize = Globals.MaxRows }).ConfigureAwait(false);

                    // Unlike the first query, this re-query orders the results by HZ_Unit.
                    tracking = await Table.Where(t => storageUnits.Select(s => s.HZ_Unit).ToList()
                        .Contains(t.HZ_Unit.ToUpper().Trim()))
                        .OrderBy(h => h.HZ_Unit).ToListAsync().ConfigureAwait(false);
                }

                return tracking;
            }
            catch (Exception)
            {
                // A failed pull or query surfaces as null, so callers must tell null apart from an
                // empty list.
                return null;
            }
        }

        public async Task<IEnumerable<HZP_TrackingID>> GetTrackingidsForStorageUnit(string storageUnit = null, bool forceRefresh = true)
        {
            await InitializeStore().ConfigureAwait(false);
            try
            {
                // Both sides are normalized, so an input of " ab1 " matches a stored "AB1".
                var tracking = (await Table.Where(t => t.HZ_Unit.ToUpper().Trim() == storageUnit.ToUpper().Trim()).ToListAsync().ConfigureAwait(false));

                if (tracking.Count <= 0 && forceRefresh)
                {
                    // Passing the unit name as the query ID lets the sync layer pull this unit
                    // incrementally, separately from other units.
                    await Table.PullAsync(storageUnit, Table.CreateQuery().Where(u => u.HZ_Unit.ToUpper().Trim() == storageUnit.ToUpper().Trim()),
                        new PullOptions { MaxPageSize = Globals.MaxRows }).ConfigureAwait(false);

                    tracking = await Table.Where(t => t.HZ_Unit.ToUpper().Trim() == storageUnit.ToUpper().Trim())
                        .OrderBy(h => h.HZ_Unit).ToListAsync().ConfigureAwait(false);
                }

                return tracking;
            }
            catch (Exception)
            {
                return null;
            }
        }

        public async Task<IEnumerable<HZP_TrackingID>> GetTrackingID(string TrackingID)
        {
            await InitializeStore().ConfigureAwait(false);
            try
            {
                // Reads only the local table; no pull is made even when nothing matches.
                return (await Table.Where(t => t.HZ_Trackingid.ToUpper().Trim() == TrackingID.ToUpper().Trim()).ToListAsync().ConfigureAwait(false));
            }
            catch (Exception)
            {
                return null;
            }
        }

        public async Task<IEnumerable<HZP_TrackingID>> GetTrackingIDWhereReceivedIfNotSetAlready(bool forceRefresh, string Unit)
        {
            await InitializeStore().ConfigureAwait(false);
            // A refresh here pulls through PullLatestAsync first, and may then pull again for the
            // unit if the filtered result is still empty.
            if (forceRefresh)
                await PullLatestAsync().ConfigureAwait(false);

            // A null HZ_OriginalDateReceived selects records not yet marked received.
            var streamt = (await Table.Where(t => t.HZ_Unit.ToUpper().Trim() == Unit.ToUpper().Trim() && t.HZ_OriginalDateReceived == null)
              .OrderBy(h => h.HZ_Unit).ToListAsync().ConfigureAwait(false));

            if (streamt.Count <= 0 && forceRefresh)
            {
                // The pull fetches every row for the unit, received or not; the re-query below
                // applies the received-date filter again.
                await Table.PullAsync(Unit, Table.CreateQuery().Where(u => u.HZ_Unit.ToUpper().Trim() == Unit.ToUpper().Trim()),
                    new PullOptions { MaxPageSize = Globals.MaxRows }).ConfigureAwait(false);

                streamt = (await Table.Where(t => t.HZ_Unit.ToUpper().Trim() == Unit.ToUpper().Trim() && t.HZ_OriginalDateReceived == null)
              .OrderBy(h => h.HZ_Unit).ToListAsync().ConfigureAwait(false));
            }

            return streamt;
        }

        public async Task<IEnumerable<HZP_TrackingID>> GetTrackingIDByDisposition(bool forceRefresh, string Disposition)
        {
            await InitializeStore().ConfigureAwait(false);
            if (forceRefresh)
                await PullLatestAsync().ConfigureAwait(false);

            // Unlike the other methods, this filters on HZ_Dispositionid.
            var streamt = (await Table.Where(t => t.HZ_Dispositionid.ToUpper().Trim() == Disposition.ToUpper().Trim())
              .OrderBy(h => h.HZ_Unit).ToListAsync().ConfigureAwait(false));

            if (streamt.Count <= 0 && forceRefresh)
            {
                // The disposition value doubles as the incremental-sync query ID.
                await Table.PullAsync(Disposition, Table.CreateQuery().Where(u => u.HZ_Dispositionid.ToUpper().Trim() == Disposition.ToUpper().Trim()),
                    new PullOptions { MaxPageSize = Globals.MaxRows }).ConfigureAwait(false);

                streamt = (await Table.Where(t => t.HZ_Dispositionid.ToUpper().Trim() == Disposition.ToUpper().Trim())
              .OrderBy(h => h.HZ_Unit).ToListAsync().ConfigureAwait(false));
            }

            return streamt;
        }

        public override string identifier
        {
            get
            {
                return "Trackingid";
            }
        }
    }
}
