/*
 * Read access to received-unit master rows, with a query that selects them by receive run once
 * InitializeStore has prepared the table.
 */
using HazMat.DataObjects;
using HazMat.DataStore.Abstractions;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;

namespace HazMat.DataStore.Azure
{
    public class HZP_Received_Unit_MasterStore : BaseStore<HZP_Received_Unit_Master>, IHZP_Received_Unit_MasterStore
    {
        public async Task<IEnumerable<HZP_Received_Unit_Master>> GetByReceiveRun(string currentReceiveRun)
        {
            await InitializeStore().ConfigureAwait(false);
            // The match ignores case, and only the stored run string is trimmed, so a stored 'r1 '
            // matches 'R1'.
            return await Table.Where(u => u.HZ_ReceiveRunString.ToUpper().Trim() == currentReceiveRun.ToUpper()).ToListAsync().ConfigureAwait(false);
        }

        public override string identifier
        {
            get { return "HZP_Received_Unit_Master"; }
        }
    }
}
