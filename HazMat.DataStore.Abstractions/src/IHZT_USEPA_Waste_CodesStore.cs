/*
 * Store of HZT_USEPA_Waste_Codes rows, with only the members inherited from IBaseStore.
 */
using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using HazMat.DataObjects;

namespace HazMat.DataStore.Abstractions
{
    public interface IHZT_USEPA_Waste_CodesStore : IBaseStore<HZT_USEPA_Waste_Codes>
    {
    }
}
