/*
 * Lists the scales that belong to the current user's site, initializing the store and optionally
 * pulling fresh data before it filters and sorts by description.
 */
using HazMat.DataStore.Abstractions;
using HazMat.DataObjects;
using System;
using System.Threading.Tasks;
using System.Linq;
using System.Collections.Generic;
using HazMat.Utils.Helpers;

namespace HazMat.DataStore.Azure
{
	public class ScaleStore : BaseStore<HZP_Scales>, IScaleStore
	{
		public async override Task<IEnumerable<HZP_Scales>> GetItemsAsync(bool forceRefresh = true)
		{
			await InitializeStore().ConfigureAwait(false);

			if (forceRefresh)
				await PullLatestAsync().ConfigureAwait(false);

			return await Table
				.Where(s => s.HZ_Site.ToUpper().Equals(Globals.user.HZ_Site.ToUpper()))
				.OrderBy(s => s.HZ_Description)
				.ToListAsync().ConfigureAwait(false);
		}

		public override string identifier => "Scales";
	}
}
