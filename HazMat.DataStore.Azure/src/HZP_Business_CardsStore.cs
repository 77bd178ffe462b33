using HazMat.DataStore.Abstractions;
using HazMat.DataObjects;

namespace HazMat.DataStore.Azure
{
    ///<summary>
    ///The Abstraction class reference to HZP_Business_Cards Class.
    ///This should not be modified unless there is a change
    ///to the HAZ database.  
    ///</summary> 
    public class HZP_Business_CardsStore : BaseStore<HZP_Business_Cards>, 
                               IHZP_Business_CardsStore
    {
        /// <summary>
        /// The identifier used for storing items.
        /// </summary>
        public override string identifier
        {
            get
            {
                // The name is a literal copied from the table name, not derived from the type, so
                // renaming the class leaves it unchanged. It must keep matching the table this
                // store syncs.
                return "HZP_Business_Cards";
            }
        }

        /// <summary>
        /// Adds nothing to the base constructor. The identifier comes only from the override above.
        /// </summary>
        public HZP_Business_CardsStore() : base()
        {
        }
    }
}
