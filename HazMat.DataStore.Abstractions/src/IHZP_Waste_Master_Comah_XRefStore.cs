/*
 * Store of HZP_Waste_Master_Comah_XRef rows, with only the members inherited from IBaseStore.
 */
using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using HazMat.DataObjects;

namespace HazMat.DataStore.Abstractions
{
    public interface IHZP_Waste_Master_Comah_XRefStore : IBaseStore<HZP_Waste_Master_Comah_XRef>
    {
    }
}
