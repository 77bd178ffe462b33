/*
 * Reads zone type records from the table that BaseStore supplies, and every query returns its rows
 * sorted by description. GetItemsAsync initializes the local store and can pull the latest data
 * before reading. The name and disposal queries don't call InitializeStore or PullLatestAsync
 * themselves, so they read whatever the table already holds.
 */
using HazMat.DataObjects;
using HazMat.DataStore.Abstractions;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using Microsoft.WindowsAzure.MobileServices;
using Plugin.Connectivity;

namespace HazMat.DataStore.Azure
{
    public class ZoneTypesStore : BaseStore<HZP_Zone_Types>, IZoneTypeStore
    {
        public override async Task<IEnumerable<HZP_Zone_Types>> GetItemsAsync(bool forceRefresh = true)
        {
            // Load the sync data store.
            await this.InitializeStore().ConfigureAwait(false);

            // forceRefresh defaults to true, so a call with no argument pulls remote changes
            // before the table is read.
            if (forceRefresh)
            {
                await this.PullLatestAsync().ConfigureAwait(false);
            }

            return await Table.OrderBy(w => w.HZ_Description)
                .ToListAsync().ConfigureAwait(false);
        }

        public async Task<HZP_Zone_Types> GetZoneTypeByName(string type)
        {

            IEnumerable<HZP_Zone_Types> Types;

            // Matching ignores case and surrounding spaces, so " water " matches "WATER"; among
            // several matches the first by description is returned, or null when none match.
            Types = await Table.Where(z => z.HZ_ZoneType.ToUpper().Trim() == type.ToUpper().Trim())
            .OrderBy(w => w.HZ_Description)
            .ToListAsync().ConfigureAwait(false);
            
            return Types.FirstOrDefault();
        }

        public async Task<IEnumerable<HZP_Zone_Types>> GetNonDisposalZoneTypes()
        {
            IEnumerable<HZP_Zone_Types> Types;

            // A row counts only if its flag trims and upper-cases to exactly "N" (or "Y" for
            // disposal zones), so any other flag value appears in neither list.
            Types = await Table.Where(z => z.HZ_IsDisposalZone_YN.ToUpper().Trim() == "N")
            .OrderBy(w => w.HZ_Description)
            .ToListAsync().ConfigureAwait(false);

            return Types;
        }

        public async Task<IEnumerable<HZP_Zone_Types>> GetDisposalZoneTypes()
        {
            IEnumerable<HZP_Zone_Types> Types;

            Types = await Table.Where(z => z.HZ_IsDisposalZone_YN.ToUpper().Trim() == "Y")
            .OrderBy(w => w.HZ_Description)
            .ToListAsync().ConfigureAwait(false);

            return Types;
        }

        public override string identifier
        {
            get
            {
                return "HZP_Zone_Types";
            }
        }
    }
}
