/*
 * Store of HZP_Site rows, adding a lookup by site string that returns a list rather than one site.
 */
using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using HazMat.DataObjects;

namespace HazMat.DataStore.Abstractions
{
    public interface ISiteStore : IBaseStore<HZP_Site>
    {
        Task<IEnumerable<HZP_Site>> GetSiteByString(string site);
    }
}
