/*
 * Lists the rows that link one unit to one waste category, reading the local table without a pull.
 * The unit and the category argument are each matched against their column, upper-cased and
 * trimmed on both sides, so ' d-1 ' matches 'D-1'. An empty list comes back when nothing matches.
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
    /// The waste categories that each unit holds.
    /// </summary>
    public class HZP_Storage_Unit_Waste_Category_XRefStore : BaseStore<HZP_Storage_Unit_Waste_Category_XRef>, IHZP_Storage_Unit_Waste_Category_XRefStore
    {
        public async Task<IEnumerable<HZP_Storage_Unit_Waste_Category_XRef>> GetWasteCategoriesByUnitByCategoryID(string unit, string wasteCategoryID)
        {
            await InitializeStore().ConfigureAwait(false);
            return await Table.Where(x => x.HZ_Unit.ToUpper().Trim() == unit.ToUpper().Trim() &&
                                          x.HZ_Category.ToUpper().Trim() == wasteCategoryID.ToUpper().Trim())
                .ToListAsync().ConfigureAwait(false);
        }

        public override string identifier => "HZP_Storage_Unit_Waste_Category_XRef";
    }
}
