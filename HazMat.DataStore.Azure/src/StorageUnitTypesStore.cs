/*
 * Reads storage unit type records from the store's local table, with every query first awaiting
 * InitializeStore. The full listing can first pull the latest records and is sorted by
 * description. The other queries filter on the permanent-unit flag or the unit type code,
 * comparing uppercased, trimmed values.
 */
using System;
using System.Linq;
using System.Linq.Expressions;
using System.Collections.Generic;
using System.Threading.Tasks;
using HazMat.DataStore.Abstractions;
using HazMat.DataObjects;

namespace HazMat.DataStore.Azure
{
	public class StorageUnitTypesStore : BaseStore<HZP_Storage_Unit_Types>, IStorageUnitTypeStore
    {
		public override async Task<IEnumerable<HZP_Storage_Unit_Types>> GetItemsAsync(bool forceRefresh = true)
        {

			await InitializeStore().ConfigureAwait(false);
			// forceRefresh defaults to true, so the pull runs unless a caller passes false.
			if (forceRefresh)
				await PullLatestAsync().ConfigureAwait(false);

			var items = await Table.OrderBy(h => h.HZ_Description).ToListAsync().ConfigureAwait(false);
			return items;
		}

		public async Task<IEnumerable<HZP_Storage_Unit_Types>> GetPermanentStorageUnitTypes()
		{
			
       		await InitializeStore().ConfigureAwait(false);

			var items = await Table.Where(u => u.HZ_PermanentUnit.ToUpper().Trim() == "Y").ToListAsync().ConfigureAwait(false);
			
			return items;
		}

		public async Task<IEnumerable<HZP_Storage_Unit_Types>> GetNonPermanentStorageUnitTypes()
        {

			await InitializeStore().ConfigureAwait(false);

			// Keeps every record whose uppercased, trimmed flag is not "Y", so "N", " n" or any
			// other value counts as non-permanent.
			var items = await Table.Where(u => u.HZ_PermanentUnit.ToUpper().Trim() != "Y").ToListAsync().ConfigureAwait(false);

			return items;
		}

		public async Task<HZP_Storage_Unit_Types> GetUnitTypeByUnitTypeID(string UnitTypeID)
        {
			await InitializeStore().ConfigureAwait(false);

			// Both sides are uppercased and trimmed, so an argument of " ab" matches a stored code
			// of "AB ".
			var items = await Table.Where(u => u.HZ_UnitType.ToUpper().Trim() == UnitTypeID.ToUpper().Trim()).ToListAsync().ConfigureAwait(false);

			// Returns null when no code matches, and the first row when several match.
			return items.FirstOrDefault();
        }

        public override string identifier => "StorageUnitTypes";
	}
}
