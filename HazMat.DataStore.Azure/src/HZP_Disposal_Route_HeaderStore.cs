/*
 * Provides the store for disposal route header records, with one query that returns every header
 * whose route ID equals the given ID once both sides are upper-cased and trimmed.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using HazMat.DataObjects;
using HazMat.DataStore.Abstractions;
using Microsoft.WindowsAzure.MobileServices.Sync;

namespace HazMat.DataStore.Azure
{
    public class HZP_Disposal_Route_HeaderStore : BaseStore<HZP_Disposal_Route_Header>, IHZP_Disposal_Route_HeaderStore
    {
        public override string identifier
        {
            get { return "HZP_Disposal_Route_Header"; }
        }
        public async Task<IEnumerable<HZP_Disposal_Route_Header>> GetByDisposalRouteID(string routeID)
        {
            // For example, " ab12" matches a stored "AB12", and the matches come back as a list.
            return await Table.Where(z => z.HZ_RouteID.ToUpper().Trim() == routeID.ToUpper().Trim()).ToListAsync().ConfigureAwait(false);
        }
    }
}
