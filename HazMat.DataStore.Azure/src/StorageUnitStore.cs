/*
 * Queries storage units through one helper. Each public lookup builds a filter on one column and
 * hands it to GetUnits. GetUnits optionally pulls, runs the filter on the local table sorted by
 * HZ_Unit, then keeps only the signed-in user's site unless checkAllSites is true. Only the unit
 * and shipment lookups let a caller widen to all sites; every other lookup passes false.
 */
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using HazMat.DataObjects;
using HazMat.DataStore.Abstractions;
using HazMat.Utils.Helpers;

namespace HazMat.DataStore.Azure
{
    /// <summary>
    /// The storage units (drums, pallets) of the user's site, or of every site when asked.
    /// </summary>
    public class StorageUnitStore : BaseStore<HZP_Storage_Units>, IStorageUnitStore
    {
        /// <summary>
        /// A failed or offline pull is ignored, so the rows already stored locally are still
        /// returned.
        /// </summary>
        async Task<IEnumerable<HZP_Storage_Units>> GetUnits(bool forceRefresh, bool checkAllSites, System.Linq.Expressions.Expression<System.Func<HZP_Storage_Units, bool>> predicate)
        {
            await InitializeStore().ConfigureAwait(false);
            if (forceRefresh)
                await PullLatestAsync().ConfigureAwait(false);

            // The site is read even when checkAllSites is true, so Globals.user must be set for
            // every lookup.
            string site = Globals.user.HZ_Site.ToUpper().Trim();
            var units = await Table.Where(predicate).OrderBy(u => u.HZ_Unit).ToListAsync().ConfigureAwait(false);
            // Site filtering runs in memory after the query. Units with a null site drop out, and
            // site ' a1 ' matches user site 'A1'.
            return checkAllSites ? units : units.Where(u => u.HZ_Site != null && u.HZ_Site.ToUpper().Trim() == site).ToList();
        }

        public Task<IEnumerable<HZP_Storage_Units>> GetStorageUnitsByUnit(bool forceRefresh, string unit, bool checkAllSites = false)
        {
            return GetUnits(forceRefresh, checkAllSites, u => u.HZ_Unit.ToUpper().Trim() == unit.ToUpper().Trim());
        }

        public Task<IEnumerable<HZP_Storage_Units>> GetStorageUnitsByZone(bool forceRefresh, string zone)
        {
            return GetUnits(forceRefresh, false, u => u.HZ_Zone.ToUpper().Trim() == zone.ToUpper().Trim());
        }

        public Task<IEnumerable<HZP_Storage_Units>> GetStorageUnitsByBatch(bool forceRefresh, string batchNo)
        {
            return GetUnits(forceRefresh, false, u => u.HZ_LotNumber.ToUpper().Trim() == batchNo.ToUpper().Trim());
        }

        public Task<IEnumerable<HZP_Storage_Units>> GetStorageUnitsByDisposition(bool forceRefresh, string dispositionID)
        {
            return GetUnits(forceRefresh, false, u => u.HZ_Dispositionid.ToUpper().Trim() == dispositionID.ToUpper().Trim());
        }

        public Task<IEnumerable<HZP_Storage_Units>> GetStorageUnitsByShipment(bool forceRefresh, string shippingID, bool checkAllSites)
        {
            return GetUnits(forceRefresh, checkAllSites, u => u.HZ_Shippingid.ToUpper().Trim() == shippingID.ToUpper().Trim());
        }

        public Task<IEnumerable<HZP_Storage_Units>> GetStorageUnitsNotUploaded(bool forceRefresh)
        {
            // Only a flag equal to 'N' counts as not uploaded.
            return GetUnits(forceRefresh, false, u => u.HZ_Uploaded_YN == "N");
        }

        public Task<IEnumerable<HZP_Storage_Units>> GetContainersFromListOfContainerIDs(bool forceRefresh, List<string> containerIDs)
        {
            // The IDs are upper-cased and trimmed once in memory, then matched against each stored
            // unit normalised the same way. Every entry must be non-null, since ToUpper runs on
            // each one.
            var ids = containerIDs.Select(c => c.ToUpper().Trim()).ToList();
            return GetUnits(forceRefresh, false, u => ids.Contains(u.HZ_Unit.ToUpper().Trim()));
        }

        public override string identifier => "HZP_Storage_Units";
    }
}
