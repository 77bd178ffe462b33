/*
 * Store of HZP_Storage_Unit_Pending rows, adding a lookup by unit. Both parameters are optional,
 * so passing only a unit needs a named argument.
 */
using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using HazMat.DataObjects;

namespace HazMat.DataStore.Abstractions
{
    public interface IHZP_Storage_Unit_PendingStore : IBaseStore<HZP_Storage_Unit_Pending>
    {
        Task<IEnumerable<HZP_Storage_Unit_Pending>> GetPendingUnitsByUnitID(bool forceRefresh = false, string Unit = "");
    }
}
