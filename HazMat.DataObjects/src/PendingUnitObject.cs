using System.Collections.Generic;

namespace HazMat.DataObjects
{
    // dynamic object used in service call - base fields must be the same
    public class PendingUnitObject : BaseDataObject
    {

        // basic fields for consignment note and drum no

        public string pendingUnitID { get; set; }
        /// <summary>
        /// Drum and consignment numbers that identify the pending unit.
        /// </summary>
        public string drumNo { get; set; }
        public string consignmentNo { get; set; }


        // other stuff

        public HZP_Zone targetZoneObject { get; set; }
        public HZP_Disposal_Route_Header disposalRouteObject { get; set; }

        /// <summary>
        /// The single pending unit being worked on; listPendingUnitObjects holds the whole set.
        /// </summary>
        public HZP_Storage_Unit_Pending pendingUnitObject { get; set; }
        public string UserComment { get; set; }


        // add to work on advanced configurations
        public HZP_Batch_Info batchInfoObject { get; set; }

        /// <summary>
        /// Each display flag pairs with an allowEdit flag; both default to false, so fields start
        /// hidden and locked.
        /// </summary>
        public bool PARAM_display_DrumNo { get; set; }
        public bool PARAM_allowEdit_DrumNo { get; set; }

        public bool PARAM_display_ConsignmentNo { get; set; }
        public bool PARAM_allowEdit_ConsignmentNo { get; set; }

        public bool PARAM_display_DisposalRoute { get; set; }
        public bool PARAM_allowEdit_DisposalRoute { get; set; }

        public bool PARAM_display_UploadButton { get; set; }

        public bool PARAM_display_BatchPicker { get; set; }

        public bool PARAM_allowCreate_Batch { get; set; }

        /// <summary>
        /// Starts as an empty list so units can be added without a null check.
        /// </summary>
        public List<HZP_Storage_Unit_Pending> listPendingUnitObjects { get; set; } = new List<HZP_Storage_Unit_Pending>();
    }
}
