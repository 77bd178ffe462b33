/*
 * Store of HZP_SELRIZA_Inspection_Results_Header rows, adding a single-row lookup by zone, week of
 * year and year, with the year passed as text.
 */
using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using HazMat.DataObjects;

namespace HazMat.DataStore.Abstractions
{
    public interface IHZP_SELRIZA_Inspection_Results_HeaderStore : IBaseStore<HZP_SELRIZA_Inspection_Results_Header>
    {
        Task<HZP_SELRIZA_Inspection_Results_Header> GetZoneRecord(string zone, int weekOfYear, string year);
    }
}
