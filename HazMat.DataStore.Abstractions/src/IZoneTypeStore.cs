/*
 * Store contract for HZP_Zone_Types rows. It adds a single-row lookup by name and a list of
 * non-disposal zone types.
 */
using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using HazMat.DataObjects;

namespace HazMat.DataStore.Abstractions
{
    public interface IZoneTypeStore : IBaseStore<HZP_Zone_Types>
    {
        Task<HZP_Zone_Types> GetZoneTypeByName(string type);
        Task<IEnumerable<HZP_Zone_Types>> GetNonDisposalZoneTypes();
    }
}
