/*
 * Store of HZP_OnSite_Disposition rows, adding a lookup by disposition ID that returns a concrete
 * List.
 */
using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using HazMat.DataObjects;

namespace HazMat.DataStore.Abstractions
{
    public interface IHZP_OnSite_DispositionStore : IBaseStore<HZP_OnSite_Disposition>
    {
        Task<List<HZP_OnSite_Disposition>> getDispositionByIDAsync(string dispositionID);
    }
}
