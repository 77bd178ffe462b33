/*
 * Store of HZP_SELRIZA_Inspection_Results rows, adding a single-row lookup by unit, week of year
 * and year, with the year passed as text.
 */
using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using HazMat.DataObjects;

namespace HazMat.DataStore.Abstractions
{
    public interface IHZP_SELRIZA_Inspection_ResultsStore : IBaseStore<HZP_SELRIZA_Inspection_Results>
    {
        Task<HZP_SELRIZA_Inspection_Results> GetUnitRecord(string unit, int weekOfYear, string year);
    }
}
