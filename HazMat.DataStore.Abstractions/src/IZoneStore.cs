/*
 * Store contract for HZP_Zone rows. It adds list lookups by a zone string and by a site string.
 */
using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using HazMat.DataObjects;

namespace HazMat.DataStore.Abstractions
{
    public interface IZoneStore : IBaseStore<HZP_Zone>
    {
        Task<IEnumerable<HZP_Zone>> GetZoneByString(string zone);
        Task<IEnumerable<HZP_Zone>> GetItemsForSiteAsync(string site);
    }
}
