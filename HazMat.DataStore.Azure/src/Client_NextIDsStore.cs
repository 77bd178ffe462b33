/*
 * Finds one HZP_Client_NextIDs row by client, ID type and sequence number. It reads the local sync
 * table only and never pulls, so it returns whatever the last pull or sync stored.
 */
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using HazMat.DataObjects;
using HazMat.DataStore.Abstractions;
using HazMat.Utils.Helpers;

namespace HazMat.DataStore.Azure
{
    /// <summary>
    /// The ranges of IDs that each device may issue, by ID type and sequence.
    /// </summary>
    public class Client_NextIDsStore : BaseStore<HZP_Client_NextIDs>, IClient_NextIDsStore
    {
        public async Task<HZP_Client_NextIDs> GetNextIDsRow(string client, string idType, int seq)
        {
            await InitializeStore().ConfigureAwait(false);
            // Client and ID type compare upper-cased and trimmed on both sides, so ' dev1 '
            // matches 'DEV1'. The sequence must be equal.
            var rows = await Table.Where(n => n.HZ_Client.ToUpper().Trim() == client.ToUpper().Trim() &&
                                              n.HZ_NextIDType.ToUpper().Trim() == idType.ToUpper().Trim() &&
                                              n.HZ_Seq == seq)
                .ToListAsync().ConfigureAwait(false);
            // Null when no row matches; when there are duplicates, the first row the query
            // returns.
            return rows.FirstOrDefault();
        }

        public override string identifier => "HZP_Client_NextIDs";
    }
}
