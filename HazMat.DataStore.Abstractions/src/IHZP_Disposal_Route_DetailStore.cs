/*
 * Store of HZP_Disposal_Route_Detail rows, adding a list lookup of the detail rows for one
 * disposal route ID.
 */
using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using HazMat.DataObjects;

namespace HazMat.DataStore.Abstractions
{
    public interface IHZP_Disposal_Route_DetailStore : IBaseStore<HZP_Disposal_Route_Detail>
    {
        Task<IEnumerable<HZP_Disposal_Route_Detail>> GetForDisposalRouteID(string routeID);
    }
}
