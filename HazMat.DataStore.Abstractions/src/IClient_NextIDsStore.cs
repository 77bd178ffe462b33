/*
 * Store of HZP_Client_NextIDs rows, adding a single-row lookup by client, ID type and sequence
 * number.
 */
using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using HazMat.DataObjects;

namespace HazMat.DataStore.Abstractions
{
    public interface IClient_NextIDsStore : IBaseStore<HZP_Client_NextIDs>
    {
        Task<HZP_Client_NextIDs> GetNextIDsRow(string client, string idType, int seq);
    }
}
