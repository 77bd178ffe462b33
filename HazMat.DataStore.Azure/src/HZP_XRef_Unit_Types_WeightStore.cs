using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using HazMat.DataObjects;
using HazMat.DataStore.Abstractions;
using HazMat.Utils.Helpers;

namespace HazMat.DataStore.Azure
{
    /// <summary>
    /// The default weight of a unit type, for one waste or for any waste.
    /// </summary>
    public class HZP_XRef_Unit_Types_WeightStore : BaseStore<HZP_XRef_Unit_Types_Weight>, IHZP_XRef_Unit_Types_WeightStore
    {
        /// <summary>
        /// The rows for the unit type and the waste, else the unit type's rows for any waste.
        /// </summary>
        public async Task<IEnumerable<HZP_XRef_Unit_Types_Weight>> GetBy_UnitTypeAndWaste_OrUnitTypeAndNullWaste(bool forceRefresh, string unitType, string waste)
        {
            await InitializeStore().ConfigureAwait(false);
            if (forceRefresh)
                await PullLatestAsync().ConfigureAwait(false);

            List<HZP_XRef_Unit_Types_Weight> rows = new List<HZP_XRef_Unit_Types_Weight>();
            if (!string.IsNullOrEmpty(waste))
                rows = await Table.Where(x => x.HZ_UnitType.ToUpper().Trim() == unitType.ToUpper().Trim() &&
                                              x.HZ_Waste.ToUpper().Trim() == waste.ToUpper().Trim())
                    .ToListAsync().ConfigureAwait(false);
            if (rows.Count == 0)
                rows = await Table.Where(x => x.HZ_UnitType.ToUpper().Trim() == unitType.ToUpper().Trim() && x.HZ_Waste == null)
                    .ToListAsync().ConfigureAwait(false);
            return rows;
        }

        public override string identifier => "HZP_XRef_Unit_Types_Weight";
    }
}
