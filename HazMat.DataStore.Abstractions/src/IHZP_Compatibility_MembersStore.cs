/*
 * Store of HZP_Compatibility_Members rows, with only the members inherited from IBaseStore.
 */
using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using HazMat.DataObjects;

namespace HazMat.DataStore.Abstractions
{
    public interface IHZP_Compatibility_MembersStore : IBaseStore<HZP_Compatibility_Members>
    {
    }
}
