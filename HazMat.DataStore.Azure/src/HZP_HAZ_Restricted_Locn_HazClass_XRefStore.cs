using HazMat.DataStore.Abstractions;
using HazMat.DataObjects;

namespace HazMat.DataStore.Azure
{
    ///<summary>
    ///The Abstraction class reference to HZP_HAZ_Restricted_Locn_HazClass_XRef Class.
    ///This should not be modified unless there is a change
    ///to the HAZ database.  
    ///</summary> 
    public class HZP_HAZ_Restricted_Locn_HazClass_XRefStore : BaseStore<HZP_HAZ_Restricted_Locn_HazClass_XRef>, 
                               IHZP_HAZ_Restricted_Locn_HazClass_XRefStore
    {
        /// <summary>
        /// The identifier used for storing items.
        /// </summary>
        public override string identifier
        {
            get
            {
                // This literal must match the restricted-location hazard-class cross-reference
                // table exactly, spelling included. It is not derived from the type name, so
                // renaming the class leaves it unchanged.
                return "HZP_HAZ_Restricted_Locn_HazClass_XRef";
            }
        }

        /// <summary>
        /// Adds nothing to the base constructor. The identifier comes only from the override above.
        /// </summary>
        public HZP_HAZ_Restricted_Locn_HazClass_XRefStore() : base()
        {
        }
    }
}
