/*
 * Store contract for HZT_UOM_Types rows. It adds a single-row lookup by a uom string.
 */
using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using HazMat.DataObjects;

namespace HazMat.DataStore.Abstractions
{
    public interface IUOMTypeStore : IBaseStore<HZT_UOM_Types>
    {
        Task<HZT_UOM_Types> GetItem(string uom);
    }
}
