/*
 * Reads rejected storage-unit records whose unit code matches the requested one, ignoring case and
 * surrounding spaces, from the local sync table. Only a forced refresh that finds no local rows
 * pulls matching rows from the remote table and queries again.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using Microsoft.WindowsAzure.MobileServices;
using Microsoft.WindowsAzure.MobileServices.Sync;
using HazMat.DataObjects;
using HazMat.DataStore.Abstractions;
using HazMat.Utils.Helpers;

namespace HazMat.DataStore.Azure
{
	public class HZP_Storage_Unit_RejectedStore: BaseStore<HZP_Storage_Unit_Rejected>, IHZP_Storage_Unit_RejectedStore
	{
		public override string identifier
		{
			get{ return "HZP_Storage_Unit_Rejected"; }
		}

		public async Task<IEnumerable<HZP_Storage_Unit_Rejected>> GetRejectedUnitsByUnitID(bool forceRefresh = false, string Unit = "")
		{
			await InitializeStore ().ConfigureAwait (false);

			var items = await Table.Where (u => u.HZ_Unit.ToUpper ().Trim () == Unit.ToUpper ().Trim ()).OrderBy(h => h.HZ_Unit).ToListAsync().ConfigureAwait (false);

			// A forced refresh skips the pull when local rows already exist, so it cannot update
			// records that are already cached.
			if (forceRefresh && items.Count == 0) {
				// The unit string serves as the pull's query ID, and each page is capped at
				// Globals.MaxRows.
				await Table.PullAsync (Unit, Table.CreateQuery ().Where (u => u.HZ_Unit.ToUpper ().Trim () == Unit.ToUpper ().Trim ()), new PullOptions () { MaxPageSize = Globals.MaxRows }).ConfigureAwait (false);
				items = await Table.Where (u => u.HZ_Unit.ToUpper ().Trim () == Unit.ToUpper().Trim()).OrderBy(h => h.HZ_Unit).ToListAsync().ConfigureAwait (false);
			}

			return items;
		}
	}
}
