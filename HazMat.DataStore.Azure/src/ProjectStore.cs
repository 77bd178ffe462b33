/*
 * Lists projects from the base store's table by initializing the store, optionally pulling fresh
 * data, and then returning rows ordered by description.
 */
using HazMat.DataStore.Abstractions;
using HazMat.DataObjects;
using System;
using System.Threading.Tasks;
using System.Linq;
using System.Collections.Generic;

namespace HazMat.DataStore.Azure
{
	public class ProjectStore : BaseStore<HZP_Projects>, IProjectStore
	{
		public async override Task<IEnumerable<HZP_Projects>> GetItemsAsync(bool forceRefresh = true)
		{
			await InitializeStore().ConfigureAwait(false);

			// With forceRefresh false no pull happens, so only rows already held locally are
			// returned.
			if (forceRefresh)
				await PullLatestAsync().ConfigureAwait(false);

			return await Table
				.OrderBy(s => s.HZ_Description)
				.ToListAsync().ConfigureAwait(false);
		}

		public override string identifier => "Projects";
	}
}
