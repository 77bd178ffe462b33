using HazMat.DataObjects;
using HazMat.DataStore.Abstractions;

namespace HazMat.DataStore.Azure
{
    /// <summary>
    /// Data store for storage unit status entities.
    /// </summary>
    public class HZP_Storage_Unit_StatusStore : BaseStore<HZP_Storage_Unit_Status>, IHZP_Storage_Unit_StatusStore
    {
        /// <summary>
        /// Overrides the identifier for synchronization.
        /// </summary>
        public override string identifier => "HZP_Storage_Unit_Status";
    }
}
