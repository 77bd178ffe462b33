/*
 * Store of HZP_Disposal_Route_Header rows, adding a lookup by disposal route ID that returns a
 * list, not a single header.
 */
using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using HazMat.DataObjects;

namespace HazMat.DataStore.Abstractions
{
    public interface IHZP_Disposal_Route_HeaderStore : IBaseStore<HZP_Disposal_Route_Header>
    {
        Task<IEnumerable<HZP_Disposal_Route_Header>> GetByDisposalRouteID(string routeID);
    }
}
