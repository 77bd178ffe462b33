using HazMat.DataStore.Abstractions;
using HazMat.DataObjects;

namespace HazMat.DataStore.Azure
{
    ///<summary>
    ///The Abstraction class reference to HZT_DangerousGoodsList Class.
    ///This should not be modified unless there is a change
    ///to the HAZ database.  
    ///</summary> 
    public class HZT_DangerousGoodsListStore : BaseStore<HZT_DangerousGoodsList>, 
                               IHZT_DangerousGoodsListStore
    {
        /// <summary>
        /// The identifier used for storing items.
        /// </summary>
        public override string identifier
        {
            get
            {
                // The name is a literal copied from the table name, not derived from the type, so
                // renaming the class leaves it unchanged. It must keep matching the dangerous
                // goods table.
                return "HZT_DangerousGoodsList";
            }
        }

        /// <summary>
        /// Adds nothing to the base constructor. The identifier comes only from the override above.
        /// </summary>
        public HZT_DangerousGoodsListStore() : base()
        {
        }
    }
}
