/*
 * Store of HZP_CycleCountHeader rows, adding two lookups by zone, each returning a single header
 * rather than a list.
 */
using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using HazMat.DataObjects;

namespace HazMat.DataStore.Abstractions
{
    public interface IHZP_CycleCountHeaderStore : IBaseStore<HZP_CycleCountHeader>
    {
        Task<HZP_CycleCountHeader> GetZoneRecord(string zone);
        Task<HZP_CycleCountHeader> GetZoneCompletedRecord(string zone);
    }
}
