/*
 * Store of HZP_Received_Unit_Reasons rows, with only the members inherited from IBaseStore.
 */
using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using HazMat.DataObjects;

namespace HazMat.DataStore.Abstractions
{
    public interface IHZP_Received_Unit_ReasonsStore : IBaseStore<HZP_Received_Unit_Reasons>
    {
    }
}
