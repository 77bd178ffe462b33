using HazMat.DataObjects;
using HazMat.DataStore.Abstractions;
using Microsoft.WindowsAzure.MobileServices;

namespace HazMat.DataStore.Azure
{
    public class HZP_SELRIZA_Inspection_ChecksStore : BaseStore<HZP_SELRIZA_Inspection_Checks>, IHZP_SELRIZA_Inspection_ChecksStore
    {
        /// <summary>
        /// Fixed identifier string for this store, spelled exactly like the
        /// HZP_SELRIZA_Inspection_Checks class name.
        /// </summary>
        public override string identifier
        {
            get { return "HZP_SELRIZA_Inspection_Checks"; }
        }
    }
}
