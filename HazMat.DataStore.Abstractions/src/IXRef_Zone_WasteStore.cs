/*
 * Store contract for HZP_XRef_Zone_Waste rows. It adds a list query for one zone, with a force
 * flag.
 */
using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using HazMat.DataObjects;

namespace HazMat.DataStore.Abstractions
{
    public interface IXRef_Zone_WasteStore : IBaseStore<HZP_XRef_Zone_Waste>
    {
        Task<IEnumerable<HZP_XRef_Zone_Waste>> GetItemsForZoneAsync(bool force, string zone);
    }
}
