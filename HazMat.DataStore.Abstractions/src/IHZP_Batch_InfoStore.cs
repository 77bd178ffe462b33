/*
 * Store of HZP_Batch_Info rows, adding list lookups by site, by exact batch number and by
 * batch-number root.
 */
using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using HazMat.DataObjects;

namespace HazMat.DataStore.Abstractions
{
    public interface IHZP_Batch_InfoStore : IBaseStore<HZP_Batch_Info>
    {
        /// <summary>
        /// Both flags default to false, unlike GetItemsAsync, whose forceRefresh defaults to true.
        /// </summary>
        Task<IEnumerable<HZP_Batch_Info>> GetBatchesForSite(string siteID, bool includeCompleted = false, bool forceRefresh = false);
        Task<IEnumerable<HZP_Batch_Info>> GetBatchByBatchNo(string batchNo, bool forceRefresh = false);
        Task<IEnumerable<HZP_Batch_Info>> GetBatchesBeginningWithRootValue(string batchRootValue, bool forceRefresh = false);
    }
}
