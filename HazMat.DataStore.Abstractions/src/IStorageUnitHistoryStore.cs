/*
 * Store of HZP_Storage_Unit_History rows, adding a list lookup of the history rows for one unit.
 */
using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using HazMat.DataObjects;

namespace HazMat.DataStore.Abstractions
{
    public interface IStorageUnitHistoryStore : IBaseStore<HZP_Storage_Unit_History>
    {
        Task<IEnumerable<HZP_Storage_Unit_History>> GetStorageUnitHistoryForUnit(String Unit);
    }
}
