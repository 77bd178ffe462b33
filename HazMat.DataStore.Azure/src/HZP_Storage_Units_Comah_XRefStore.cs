/*
 * Looks up HZP_Storage_Units_Comah_XRef records, either by COMAH code or by unit, and supplies the
 * store's identifier. Both lookups filter the inherited Table with a Where clause that ignores
 * letter case. They then collect the matching rows with ToListAsync. ConfigureAwait(false) means
 * the rest of the method does not need to resume on the caller's context.
 */
using System;
using System.Collections.Generic;

using Microsoft.WindowsAzure.MobileServices;
using Newtonsoft.Json;
using Xamarin.Forms;
using System.Runtime.CompilerServices;
using System.Threading.Tasks;
namespace HazMat.DataStore.Azure
{
    public class HZP_Storage_Units_Comah_XRefStore : BaseStore<HazMat.DataObjects.HZP_Storage_Units_Comah_XRef>, HazMat.DataStore.Abstractions.IHZP_Storage_Units_Comah_XRefStore
    {
        public async System.Threading.Tasks.Task<List<HazMat.DataObjects.HZP_Storage_Units_Comah_XRef>> GetStorage_Units_Comah_XRefByComah(string Comah)
        {
            // Only the stored code is trimmed and upper-cased, while the argument is just
            // upper-cased, so "abc" matches a stored " ABC " but "abc " matches nothing.
            return await Table.Where(s => s.HZ_ComahCode.ToUpper().Trim() == Comah.ToUpper()).ToListAsync().ConfigureAwait(false);
        }

        public async System.Threading.Tasks.Task<List<HazMat.DataObjects.HZP_Storage_Units_Comah_XRef>> GetStorage_Units_Comah_XRefByUnit(string Unit)
        {
            // Same matching rule as the COMAH lookup: stored unit trimmed, argument not.
            return await Table.Where(s => s.HZ_Unit.ToUpper().Trim() == Unit.ToUpper()).ToListAsync().ConfigureAwait(false);
        }

        public override string identifier
        {
            get
            {
                return "HZP_Storage_Units_Comah_XRef";
            }
        }
    }
}
