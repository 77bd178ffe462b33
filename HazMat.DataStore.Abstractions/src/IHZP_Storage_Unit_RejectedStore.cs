/*
 * Store of HZP_Storage_Unit_Rejected rows, adding a lookup by unit. Both parameters are optional,
 * so passing only a unit needs a named argument.
 */
using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using HazMat.DataObjects;

namespace HazMat.DataStore.Abstractions
{
    public interface IHZP_Storage_Unit_RejectedStore : IBaseStore<HZP_Storage_Unit_Rejected>
    {
        Task<IEnumerable<HZP_Storage_Unit_Rejected>> GetRejectedUnitsByUnitID(bool forceRefresh = false, string Unit = "");
    }
}
