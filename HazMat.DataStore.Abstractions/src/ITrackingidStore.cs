/*
 * Store contract for HZP_TrackingID rows. It adds list queries by a list of storage units, by one
 * storage unit, by tracking ID, by a unit and by a disposition.
 */
using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using HazMat.DataObjects;

namespace HazMat.DataStore.Abstractions
{
    public interface ITrackingidStore : IBaseStore<HZP_TrackingID>
    {
        /// <summary>
        /// Both storage-unit queries default their filter to null and forceRefresh to true. The
        /// last two queries must be given the flag.
        /// </summary>
        Task<IEnumerable<HZP_TrackingID>> GetTrackingidsForStorageUnits(List<HZP_Storage_Units> storageUnits = null, bool forceRefresh = true);
        Task<IEnumerable<HZP_TrackingID>> GetTrackingidsForStorageUnit(string storageUnit = null, bool forceRefresh = true);
        Task<IEnumerable<HZP_TrackingID>> GetTrackingID(string TrackingID);
        Task<IEnumerable<HZP_TrackingID>> GetTrackingIDWhereReceivedIfNotSetAlready(bool forceRefresh, string Unit);
        Task<IEnumerable<HZP_TrackingID>> GetTrackingIDByDisposition(bool forceRefresh, string Disposition);
    }
}
