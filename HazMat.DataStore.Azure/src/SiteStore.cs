/*
 * Reads site records from the base store's table; one method lists every site after initialization
 * and an optional pull, and the other filters by a given site string.
 */
using HazMat.DataStore.Abstractions;
using HazMat.DataObjects;
using System;
using System.Threading.Tasks;
using System.Linq;
using System.Collections.Generic;

namespace HazMat.DataStore.Azure
{
	public class SiteStore : BaseStore<HZP_Site>, ISiteStore
	{
		public async override Task<IEnumerable<HZP_Site>> GetItemsAsync(bool forceRefresh = true)
		{
			await InitializeStore().ConfigureAwait(false);

			if (forceRefresh)
				await PullLatestAsync().ConfigureAwait(false);

			return await Table
				.OrderBy(z => z.HZ_Description)
				.ToListAsync().ConfigureAwait(false);
		}

		/// <summary>
		/// This method neither initializes the store nor pulls, so it queries whatever the table
		/// currently holds.
		/// </summary>
		public async Task<IEnumerable<HZP_Site>> GetSiteByString(string site)
		{
			await Table
				.OrderBy(z => z.HZ_Description)
				.ToListAsync().ConfigureAwait(false);

			return await Table
				.Where(z => z.HZ_Site.ToUpper().Trim().Equals(site.ToUpper().Trim()))
				.OrderBy(z => z.HZ_Description)
				.ToListAsync().ConfigureAwait(false);
		}

		public override string identifier => "Sites";
	}
}
