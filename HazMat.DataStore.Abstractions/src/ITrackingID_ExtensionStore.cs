/*
 * Store contract for HZP_TrackingID_Extension rows. It adds list lookups by tracking ID and by
 * type, and a lookup by serial that returns a single row.
 */
using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using HazMat.DataObjects;

namespace HazMat.DataStore.Abstractions
{
    public interface ITrackingID_ExtensionStore : IBaseStore<HZP_TrackingID_Extension>
    {
        Task<IEnumerable<HZP_TrackingID_Extension>> GetTrackingID(string TrackingID);
        Task<HZP_TrackingID_Extension> GetTrackingIDBySerial(string serial);
        Task<IEnumerable<HZP_TrackingID_Extension>> GetItemsByType(string type);
    }
}
