using HazMat.DataStore.Abstractions;
using HazMat.DataObjects;

namespace HazMat.DataStore.Azure
{
    ///<summary>
    ///The Abstraction class reference to HZP_XRef_Waste_HCodes Class.
    ///This should not be modified unless there is a change
    ///to the HAZ database.  
    ///</summary> 
    public class HZP_XRef_Waste_HCodesStore : BaseStore<HZP_XRef_Waste_HCodes>, 
                               IHZP_XRef_Waste_HCodesStore
    {
        /// <summary>
        /// The identifier used for storing items.
        /// </summary>
        public override string identifier
        {
            get
            {
                // The name is a literal copied from the table name, not derived from the type, so
                // renaming the class leaves it unchanged. It must keep matching the waste
                // cross-reference table.
                return "HZP_XRef_Waste_HCodes";
            }
        }

        /// <summary>
        /// Adds nothing to the base constructor. The identifier comes only from the override above.
        /// </summary>
        public HZP_XRef_Waste_HCodesStore() : base()
        {
        }
    }
}
