/*
 * Store of HZP_System_History rows, adding a list lookup of history rows for one storage unit.
 */
using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using HazMat.DataObjects;

namespace HazMat.DataStore.Abstractions
{
    public interface ISystemHistoryStore : IBaseStore<HZP_System_History>
    {
        Task<IEnumerable<HZP_System_History>> GetStorageUnitHistory(string StorageUnit);
    }
}
