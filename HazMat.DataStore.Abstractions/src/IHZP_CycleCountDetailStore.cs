/*
 * Store of HZP_CycleCountDetail rows, adding two list lookups: one by zone and one by unit.
 */
using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using HazMat.DataObjects;

namespace HazMat.DataStore.Abstractions
{
    public interface IHZP_CycleCountDetailStore : IBaseStore<HZP_CycleCountDetail>
    {
        Task<IEnumerable<HZP_CycleCountDetail>> GetAllRecordsForZone(string zone);
        Task<IEnumerable<HZP_CycleCountDetail>> GetCycleCountForUnit(string unit);
    }
}
