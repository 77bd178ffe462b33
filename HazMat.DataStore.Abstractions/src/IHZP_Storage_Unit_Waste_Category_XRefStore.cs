/*
 * Store of HZP_Storage_Unit_Waste_Category_XRef rows, adding a list lookup that takes both a unit
 * and a waste category ID.
 */
using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using HazMat.DataObjects;

namespace HazMat.DataStore.Abstractions
{
    public interface IHZP_Storage_Unit_Waste_Category_XRefStore : IBaseStore<HZP_Storage_Unit_Waste_Category_XRef>
    {
        Task<IEnumerable<HZP_Storage_Unit_Waste_Category_XRef>> GetWasteCategoriesByUnitByCategoryID(string unit, string wasteCategoryID);
    }
}
