/*
 * Carries one shipment's state: its shipping ID and record, a list of unit-waste links, the source
 * zone and batch, an error flag, and gb/gs/PARAM settings. It derives from BaseDataObject but adds
 * no logic.
 */
using System.Collections.Generic;

namespace HazMat.DataObjects
{
    public class ShipmentObject : BaseDataObject
    {
        public string ShippingID { get; set; }
        public HZP_ShippingIDs ShippingIDsObject { get; set; }
        /// <summary>
        /// The list is null until assigned, so callers must set it before iterating over it.
        /// </summary>
        public List<Storage_Xref_Waste> shipmentUnits { get; set; }
        public string GPS { get; set; }
        public bool HasError { get; set; }

        public HZP_Zone FromZoneObject { get; set; }
        public HZP_Batch_Info FromBatchObject { get; set; }

        public bool gbAUDITING { get; set; }
        public string gsSHIPPINGID { get; set; }
        public bool gbUNCLASSUNQTYWASTE { get; set; }
        public bool gbAllowEmptyUnits { get; set; }

        public bool PARAM_TransferWasteToBulkContainerIfBulkShipment { get; set; }
        public bool PARAM_RestrictEmptyContainersThatAreDirtyAndRequireCleaning { get; set; }
    }
}
