/*
 * Store of HZP_SELRIZA_Inspection_Checks rows, with only the members inherited from IBaseStore.
 */
using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using HazMat.DataObjects;

namespace HazMat.DataStore.Abstractions
{
    public interface IHZP_SELRIZA_Inspection_ChecksStore : IBaseStore<HZP_SELRIZA_Inspection_Checks>
    {
    }
}
