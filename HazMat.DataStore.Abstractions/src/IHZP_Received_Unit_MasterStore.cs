/*
 * Store of HZP_Received_Unit_Master rows, adding a list lookup of the rows for one receive run.
 */
using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using HazMat.DataObjects;

namespace HazMat.DataStore.Abstractions
{
    public interface IHZP_Received_Unit_MasterStore : IBaseStore<HZP_Received_Unit_Master>
    {
        Task<IEnumerable<HZP_Received_Unit_Master>> GetByReceiveRun(string currentReceiveRun);
    }
}
