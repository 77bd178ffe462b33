/*
 * Fetches the detail rows of one disposal route. The route ID is matched without regard to case or
 * surrounding spaces, and the rows are ordered by ascending HZ_Seq so they come back in sequence.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using System.Net.Http;
using Microsoft.WindowsAzure.MobileServices;
using Microsoft.WindowsAzure.MobileServices.SQLiteStore;
using Microsoft.WindowsAzure.MobileServices.Sync;
using ModernHttpClient;
using Newtonsoft.Json;

using Plugin.Connectivity;
using Plugin.Connectivity.Abstractions;
using HazMat.DataObjects;
using HazMat.DataStore.Abstractions;

namespace HazMat.DataStore.Azure
{
    //DataStore for HZP_Disposal_Route_Detail
    public class HZP_Disposal_Route_DetailStore : BaseStore<HZP_Disposal_Route_Detail>, IHZP_Disposal_Route_DetailStore
    {
        //Return the identifier name
        public override string identifier
        {
            get { return "HZP_Disposal_Route_Detail"; }
        }


        //******************************************
        //* Public Methods
        //******************************************
        #region Public Methods
        //Gets Disposal Route Detail object for a supplied routeID
        public async Task<IEnumerable<HZP_Disposal_Route_Detail>> GetForDisposalRouteID(string routeID)
        {
            //Query the table
            var items = await Table.Where(z => z.HZ_RouteID.ToUpper().Trim() == routeID.ToUpper().Trim()).OrderBy(w => w.HZ_Seq).ToListAsync().ConfigureAwait(false);

            // The result is an empty list, not null, when no row carries the route ID. For
            // example, the IDs ' r1' and 'R1 ' both become 'R1' and match a stored 'r1'.
            return items;
        }

        #endregion

    }
}
