/*
 * Lists one main menu's sub-menu rows ordered by HZ_SubSeq, pulling first when forceRefresh is
 * set. A failed or offline pull is ignored, and the local rows are returned anyway.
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
    /// The sub-menus that each menu lists, in their sequence.
    /// </summary>
    public class MobileMenusSubMenuDetailsStore : BaseStore<HZP_MobileMenusSubMenuDetails>, IMobileMenusSubMenuDetailsStore
    {
        public async Task<IEnumerable<HZP_MobileMenusSubMenuDetails>> GetMobileMenusSubMenuDetailsByMainMenu(bool forceRefresh, string menu)
        {
            await InitializeStore().ConfigureAwait(false);
            if (forceRefresh)
                await PullLatestAsync().ConfigureAwait(false);

            // Only the stored name is trimmed; the argument is neither trimmed nor upper-cased.
            // The caller must therefore pass the name already trimmed and in its stored case, so
            // 'Main' matches 'Main '.
            return await Table.Where(m => m.HZ_MainMenuName.Trim() == menu)
                .OrderBy(m => m.HZ_SubSeq).ToListAsync().ConfigureAwait(false);
        }

        public override string identifier => "MobileMenusSubMenuDetails";
    }
}
