/*
 * Store contract for HZP_Waste_Master rows, implemented by WasteMasterStore. It adds a single-row
 * lookup by waste code and lists by hazard class and by the storage units' last wastes. It also
 * adds a list by the user's site, with two optional narrowing flags.
 */
using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using HazMat.DataObjects;

namespace HazMat.DataStore.Abstractions
{
    public interface IWasteMasterStore : IBaseStore<HZP_Waste_Master>
    {
        Task<HZP_Waste_Master> GetItemByWasteCode(string waste);
        Task<IEnumerable<HZP_Waste_Master>> GetItemsByClassAsync(string hazardClass);
        Task<IEnumerable<HZP_Waste_Master>> GetWasteProfilesForContainersLastWasteIDs(List<HZP_Storage_Units> storageUnits);
        Task<IEnumerable<HZP_Waste_Master>> GetWasteProfilesForUserSiteOrNotSiteSpecific(bool forceRefresh, bool limitToInHouseWaste, bool limitToMixedWaste);
    }
}
