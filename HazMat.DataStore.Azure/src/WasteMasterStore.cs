/*
 * Reads waste master rows from the local table. Only the site-scoped listing can pull first; the
 * other lookups use local data as it stands. Waste codes match upper-cased and trimmed on both
 * sides.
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
    /// The waste codes (profiles) that tracked items are classified by.
    /// </summary>
    public class WasteMasterStore : BaseStore<HZP_Waste_Master>, IWasteMasterStore
    {
        public async Task<HZP_Waste_Master> GetItemByWasteCode(string waste)
        {
            await InitializeStore().ConfigureAwait(false);
            // Returns the first row for the code, or null when none matches.
            var rows = await Table.Where(w => w.HZ_Waste.ToUpper().Trim() == waste.ToUpper().Trim()).ToListAsync().ConfigureAwait(false);
            return rows.FirstOrDefault();
        }

        public async Task<IEnumerable<HZP_Waste_Master>> GetItemsByClassAsync(string hazardClass)
        {
            await InitializeStore().ConfigureAwait(false);
            // The hazard class is trimmed on both sides but keeps its case, unlike the waste-code
            // lookups. Results are sorted by waste code.
            return await Table.Where(w => w.HZ_HazardClass.Trim() == hazardClass.Trim())
                .OrderBy(w => w.HZ_Waste).ToListAsync().ConfigureAwait(false);
        }

        /// <summary>
        /// The waste codes that the units last held.
        /// </summary>
        public async Task<IEnumerable<HZP_Waste_Master>> GetWasteProfilesForContainersLastWasteIDs(List<HZP_Storage_Units> storageUnits)
        {
            await InitializeStore().ConfigureAwait(false);
            // Units whose last waste is null or empty are skipped, and duplicates collapse after
            // normalising. For example, units holding 'w1', ' W1 ' and '' give the single code
            // 'W1'.
            var wastes = storageUnits.Where(u => !string.IsNullOrEmpty(u.HZ_LastWaste)).Select(u => u.HZ_LastWaste.ToUpper().Trim()).Distinct().ToList();
            return await Table.Where(w => wastes.Contains(w.HZ_Waste.ToUpper().Trim())).ToListAsync().ConfigureAwait(false);
        }

        /// <summary>
        /// The enabled waste codes of the user's site or of no site, limited to those generated in
        /// house or to mixed wastes when asked.
        /// </summary>
        public async Task<IEnumerable<HZP_Waste_Master>> GetWasteProfilesForUserSiteOrNotSiteSpecific(bool forceRefresh, bool limitToInHouseWaste, bool limitToMixedWaste)
        {
            await InitializeStore().ConfigureAwait(false);
            if (forceRefresh)
                await PullLatestAsync().ConfigureAwait(false);

            // Globals.user must be set. Its site is upper-cased and trimmed once and then used in
            // the query.
            string site = Globals.user.HZ_Site.ToUpper().Trim();
            // A row passes when its enabled flag is not 'N' and its default site is null, blank or
            // the user's site. With user site 'A1', default sites ' a1 ' and '' pass, while 'B2'
            // is dropped.
            var wastes = await Table.Where(w => w.HZ_Enabled_YN != "N" &&
                                                (w.HZ_DefaultSite == null || w.HZ_DefaultSite.Trim() == "" || w.HZ_DefaultSite.ToUpper().Trim() == site))
                .OrderBy(w => w.HZ_Waste).ToListAsync().ConfigureAwait(false);
            // The two flags narrow the list in memory, each only when it is true. With both true,
            // a row must be marked 'Y' for in-house and 'Y' for mixed.
            return wastes.Where(w => (!limitToInHouseWaste || w.HZ_IsGeneratedInHouse_YN == "Y") &&
                                     (!limitToMixedWaste || w.HZ_IsMixedWaste_YN == "Y")).ToList();
        }

        public override string identifier => "HZP_Waste_Master";
    }
}
