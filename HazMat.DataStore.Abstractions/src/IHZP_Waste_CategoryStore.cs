/*
 * Store of HZP_Waste_Category rows, with only the members inherited from IBaseStore.
 */
using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using HazMat.DataObjects;

namespace HazMat.DataStore.Abstractions
{
    public interface IHZP_Waste_CategoryStore : IBaseStore<HZP_Waste_Category>
    {
    }
}
