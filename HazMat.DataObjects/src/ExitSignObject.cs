/*
 * Holds one exit-sign entry: the waste code, storage unit and tracking ID, each as both a string
 * and an object, plus the unit of measure, an optional pre-printed tracking ID and the nuclides
 * with their activities. It has no base class, so unlike the BaseDataObject types it gets no
 * generated id. The gs and gb members carry configuration.
 */
using MvvmHelpers;
using Newtonsoft.Json;

namespace HazMat.DataObjects
{
    // dynamic object used in service call - base fields must be the same
    public class ExitSignObject
    {
        public HZP_Waste_Master wasteCode { get; set; }
        public string storageUnit { get; set; }
        public HZP_Storage_Units storageUnitObject { get; set; }
        public HZT_UOM_Types UOM { get; set; }
        public string trackingId { get; set; }
        public HZP_TrackingID trackingIdObject { get; set; }
        public HZP_TrackingID_Extension trackingID_Extension { get; set; }
        public string prePrintTrackingID { get; set; }

        // configuration items
        public string gsFromUnit { get; set; }
        public string gsUOM { get; set; }
        public string gsWASTECODE { get; set; }
        public string gsEXTENSIONTYPE { get; set; }
        public string gsTOUNITMAXACTIVITY { get; set; }
        public string gsPACKEDUNITTYPE { get; set; }
        public string gsEXTENSIONTYPETEXT { get; set; }
        public string gsDEFAULTSEARCHMETHOD { get; set; }

        public bool gbUSETRACKINGPREPRINTS { get; set; }
        public bool gbUSEBASICMODE { get; set; }

        /// <summary>
        /// Begins as an empty MvvmHelpers collection instead of null, so bound views are notified
        /// as nuclides are added or removed.
        /// </summary>
        public ObservableRangeCollection<ItemNuclide> itemNuclides { get; set; } = new ObservableRangeCollection<ItemNuclide>();
        /// <summary>
        /// Starts as "H-3" until configuration replaces it.
        /// </summary>
        public string gsDEFAULTNUCLIDE { get; set; } = "H-3";
    }
}
