/*
 * Store of HZP_USEPA_Waste_Array rows, with only the members inherited from IBaseStore.
 */
using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using HazMat.DataObjects;

namespace HazMat.DataStore.Abstractions
{
    public interface IHZP_USEPA_Waste_ArrayStore : IBaseStore<HZP_USEPA_Waste_Array>
    {
    }
}
