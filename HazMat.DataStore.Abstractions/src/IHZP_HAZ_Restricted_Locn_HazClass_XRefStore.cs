/*
 * Store of HZP_HAZ_Restricted_Locn_HazClass_XRef rows, offering only the members IBaseStore
 * declares.
 */
using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using HazMat.DataObjects;

namespace HazMat.DataStore.Abstractions
{
    public interface IHZP_HAZ_Restricted_Locn_HazClass_XRefStore : IBaseStore<HZP_HAZ_Restricted_Locn_HazClass_XRef>
    {
    }
}
