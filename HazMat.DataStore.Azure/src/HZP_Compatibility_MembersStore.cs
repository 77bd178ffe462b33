using HazMat.DataObjects;
using HazMat.DataStore.Abstractions;

namespace HazMat.DataStore.Azure
{
    /// <summary>
    /// Data store for compatibility member entities.
    /// </summary>
    public class HZP_Compatibility_MembersStore : BaseStore<HZP_Compatibility_Members>, IHZP_Compatibility_MembersStore
    {
        /// <summary>
        /// Overrides the identifier for synchronization.
        /// </summary>
        public override string identifier => "HZP_Compatibility_Members";
    }
}
