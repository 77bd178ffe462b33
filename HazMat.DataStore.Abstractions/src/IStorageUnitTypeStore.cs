/*
 * Store of HZP_Storage_Unit_Types rows, adding lists of permanent and non-permanent unit types and
 * a single-row lookup by unit type ID.
 */
using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using HazMat.DataObjects;

namespace HazMat.DataStore.Abstractions
{
    public interface IStorageUnitTypeStore : IBaseStore<HZP_Storage_Unit_Types>
    {
        Task<IEnumerable<HZP_Storage_Unit_Types>> GetPermanentStorageUnitTypes();
        Task<IEnumerable<HZP_Storage_Unit_Types>> GetNonPermanentStorageUnitTypes();
        Task<HZP_Storage_Unit_Types> GetUnitTypeByUnitTypeID(string UnitTypeID);
    }
}
