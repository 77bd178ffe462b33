/*
 * Store of HZP_Storage_Units rows, adding seven list lookups: by unit, zone, batch, disposition,
 * shipment, not-uploaded state and a list of container IDs.
 */
using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using HazMat.DataObjects;

namespace HazMat.DataStore.Abstractions
{
    public interface IStorageUnitStore : IBaseStore<HZP_Storage_Units>
    {
        /// <summary>
        /// Here checkAllSites defaults to false. In GetStorageUnitsByShipment it has no default and
        /// must be given.
        /// </summary>
        Task<IEnumerable<HZP_Storage_Units>> GetStorageUnitsByUnit(bool forceRefresh, string unit, bool checkAllSites = false);
        Task<IEnumerable<HZP_Storage_Units>> GetStorageUnitsByZone(bool forceRefresh, string zone);
        Task<IEnumerable<HZP_Storage_Units>> GetStorageUnitsByBatch(bool forceRefresh, string batchNo);
        Task<IEnumerable<HZP_Storage_Units>> GetStorageUnitsByDisposition(bool forceRefresh, string dispositionID);
        Task<IEnumerable<HZP_Storage_Units>> GetStorageUnitsByShipment(bool forceRefresh, string shippingID, bool checkAllSites);
        Task<IEnumerable<HZP_Storage_Units>> GetStorageUnitsNotUploaded(bool forceRefresh);
        Task<IEnumerable<HZP_Storage_Units>> GetContainersFromListOfContainerIDs(bool forceRefresh, List<string> containerIDs);
    }
}
