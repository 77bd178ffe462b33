/*
 * Store of HZP_Storage_Units_Comah_XRef rows, with only the members inherited from IBaseStore.
 */
using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using HazMat.DataObjects;

namespace HazMat.DataStore.Abstractions
{
    public interface IHZP_Storage_Units_Comah_XRefStore : IBaseStore<HZP_Storage_Units_Comah_XRef>
    {
    }
}
