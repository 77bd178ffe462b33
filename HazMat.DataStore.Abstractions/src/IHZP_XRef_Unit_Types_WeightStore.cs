/*
 * Store of HZP_XRef_Unit_Types_Weight rows, adding a list lookup by unit type and waste. Its
 * forceRefresh has no default, unlike GetItemsAsync's.
 */
using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using HazMat.DataObjects;

namespace HazMat.DataStore.Abstractions
{
    public interface IHZP_XRef_Unit_Types_WeightStore : IBaseStore<HZP_XRef_Unit_Types_Weight>
    {
        Task<IEnumerable<HZP_XRef_Unit_Types_Weight>> GetBy_UnitTypeAndWaste_OrUnitTypeAndNullWaste(bool forceRefresh, string unitType, string waste);
    }
}
