/*
 * Store for received units that adds only the identifier override; all querying and syncing comes
 * from BaseStore.
 */
using HazMat.DataObjects;
using HazMat.DataStore.Abstractions;
using System.Net.Http;
using Microsoft.WindowsAzure.MobileServices;
using Microsoft.WindowsAzure.MobileServices.SQLiteStore;

namespace HazMat.DataStore.Azure
{
    public class HZP_Received_UnitsStore : BaseStore<HZP_Received_Units>, IHZP_Received_UnitsStore
    {
        public override string identifier
        {
            get { return "HZP_Received_Units"; }
        }
    }
}
