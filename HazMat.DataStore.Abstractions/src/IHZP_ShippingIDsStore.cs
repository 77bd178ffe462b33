/*
 * Store of HZP_ShippingIDs rows, adding three list lookups: shipments, shipping IDs by string, and
 * inter-site shipments not yet received, where only the last takes forceRefresh.
 */
using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using HazMat.DataObjects;

namespace HazMat.DataStore.Abstractions
{
    public interface IHZP_ShippingIDsStore : IBaseStore<HZP_ShippingIDs>
    {
        Task<IEnumerable<HZP_ShippingIDs>> GetShipments();
        Task<IEnumerable<HZP_ShippingIDs>> GetShipingIDByString(string id);
        Task<IEnumerable<HZP_ShippingIDs>> GetShippedInterSitesNotYetReceived(bool forceRefresh = false);
    }
}
