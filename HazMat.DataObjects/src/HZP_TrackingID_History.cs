/*
 * Holds a snapshot of one tracking ID's state as plain settable properties: shipment and
 * disposition, current, original and shipped quantities with their units, origin references, costs
 * and revenue, compliance, job tickets, receipt and acceptance data, and order references. Every
 * member is a string or a nullable value type, so each can be left unset. No relation between
 * fields is enforced here.
 */
using System;

namespace HazMat.DataObjects
{
    public class HZP_TrackingID_History : BaseDataObject
    {
        public string HZ_InstallationCode { get; set; }
        public string HZ_TransGroupID { get; set; }
        public string HZ_Trackingid { get; set; }
        public string HZ_Shippingid { get; set; }
        public string HZ_Dispositionid { get; set; }
        public Int16? HZ_ShippingSeq { get; set; }
        /// <summary>
        /// Current, original and shipped quantities each depend on their own unit field (HZ_UOM,
        /// HZ_OriginalUOM and HZ_ShippedUOM), and no conversion between them happens here.
        /// </summary>
        public decimal? HZ_Qty { get; set; }
        public string HZ_UOM { get; set; }
        public decimal? HZ_OriginalQty { get; set; }
        public decimal? HZ_ShippedQty { get; set; }
        public string HZ_OriginalUOM { get; set; }
        public DateTime? HZ_OriginalDate { get; set; }
        public string HZ_Order { get; set; }
        public string HZ_Project { get; set; }
        public string HZ_Sample { get; set; }
        public string HZ_Product { get; set; }
        public string HZ_SiteCreated { get; set; }
        public string HZ_ZoneCreated { get; set; }
        public string HZ_Waste { get; set; }
        public string HZ_Unit { get; set; }
        /// <summary>
        /// Int16? code whose values are not defined in this class.
        /// </summary>
        public Int16? HZ_Determination { get; set; }
        public string HZ_SplitFrom { get; set; }
        /// <summary>
        /// Five cost components are stored separately, and no total is derived in this class.
        /// </summary>
        public decimal? HZ_DisposalCost { get; set; }
        public decimal? HZ_LaborCost { get; set; }
        public decimal? HZ_OverheadCost { get; set; }
        public decimal? HZ_InterSiteTransitCost { get; set; }
        public decimal? HZ_InternalCost { get; set; }
        public string HZ_Year { get; set; }
        public string HZ_HowCompleted { get; set; }
        public string HZ_LotNumber { get; set; }
        public string HZ_LabSmallYorN { get; set; }

        public string HZ_OriginalPhantom { get; set; }
        public string HZ_DRCode { get; set; }
        public DateTime? HZ_ShipDispDate { get; set; }
        public string HZ_LastUnit { get; set; }
        public DateTime? HZ_DateTimeCompliance { get; set; }
        public string HZ_StateCode { get; set; }
        public string HZ_ContainerCode { get; set; }
        /// <summary>
        /// HZ_RevenuePerUOM and HZ_Revenue are independent, and nothing here computes one from the
        /// other or from the quantity.
        /// </summary>
        public decimal? HZ_RevenuePerUOM { get; set; }
        public string HZ_BusinessUnit { get; set; }
        /// <summary>
        /// Original, current and previous job tickets are kept side by side, so this record holds
        /// at most these three ticket values.
        /// </summary>
        public string HZ_WIMS_OriginalJobTicketNo { get; set; }
        public string HZ_WIMS_CurrentJobTicketNo { get; set; }
        public string HZ_WIMS_PreviousJobTicketNo { get; set; }
        public string HZ_DisposalRouteid { get; set; }
        public string HZ_ReceiptComment { get; set; }
        public string HZ_PreviousSite { get; set; }
        public DateTime? HZ_OriginalDateReceived { get; set; }
        public DateTime? HZ_CurrentDateReceived { get; set; }

        public string HZ_Generator { get; set; }
        public decimal? HZ_Revenue { get; set; }
        public DateTime? HZ_DateAccepted { get; set; }
        public string HZ_AcceptedBy { get; set; }
        public string HZ_AcceptedComment { get; set; }
        public string HZ_SalesOrderNo { get; set; }
        public string HZ_SalesOrderLineNo { get; set; }
        public string HZ_DrumNo { get; set; }
        public string HZ_ConsignmentNoteNo { get; set; }
        public string HZ_ShippedUOM { get; set; }
    }
}
