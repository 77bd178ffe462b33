/*
 * Store of HZP_Storage_Unit_Status rows, with only the members inherited from IBaseStore.
 */
using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using HazMat.DataObjects;

namespace HazMat.DataStore.Abstractions
{
    public interface IHZP_Storage_Unit_StatusStore : IBaseStore<HZP_Storage_Unit_Status>
    {
    }
}
