/*
 * Store of HZP_TrackingID_Comah_XRef rows, with only the members inherited from IBaseStore.
 */
using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using HazMat.DataObjects;

namespace HazMat.DataStore.Abstractions
{
    public interface IHZP_TrackingID_Comah_XRefStore : IBaseStore<HZP_TrackingID_Comah_XRef>
    {
    }
}
