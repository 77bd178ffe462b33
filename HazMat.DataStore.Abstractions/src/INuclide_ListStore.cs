/*
 * Store of HZT_Nuclide_List rows, adding a lookup by nuclide name that returns one row, not a
 * list.
 */
using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using HazMat.DataObjects;

namespace HazMat.DataStore.Abstractions
{
    public interface INuclide_ListStore : IBaseStore<HZT_Nuclide_List>
    {
        Task<HZT_Nuclide_List> GetItemsByNameAsync(string nuclide);
    }
}
