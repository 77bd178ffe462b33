/*
 * Store of HZP_Department rows, adding a single-row lookup by department name and a list of the
 * departments for a site.
 */
using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using HazMat.DataObjects;

namespace HazMat.DataStore.Abstractions
{
    public interface IHZP_DepartmentStore : IBaseStore<HZP_Department>
    {
        Task<HZP_Department> GetDepartmentByName(string depart);
        Task<IEnumerable<HZP_Department>> GetItemsForSiteAsync(string site);
    }
}
