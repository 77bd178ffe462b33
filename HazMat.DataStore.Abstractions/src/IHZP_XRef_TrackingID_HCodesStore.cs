/*
 * Store of HZP_XRef_TrackingID_HCodes rows, with only the members inherited from IBaseStore.
 */
using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using HazMat.DataObjects;

namespace HazMat.DataStore.Abstractions
{
    public interface IHZP_XRef_TrackingID_HCodesStore : IBaseStore<HZP_XRef_TrackingID_HCodes>
    {
    }
}
