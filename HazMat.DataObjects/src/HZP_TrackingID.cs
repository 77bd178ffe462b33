/*
 * Holds one tracked item's record as plain settable properties: quantities with their units,
 * origin, links to shipping, unit and waste, cost figures and acceptance details. Every
 * value-typed field is nullable, so null marks an unset value. The record has no display helpers
 * and does not override getValue.
 */
using System;
using HazMat.DataObjects;
using MvvmHelpers;
using Newtonsoft.Json;

namespace HazMat.DataObjects
{
	public class HZP_TrackingID : BaseDataObject
	{
		/// <summary>
		/// The explicit parameterless constructor sets nothing, so every property starts as null.
		/// </summary>
		public HZP_TrackingID()
		{
		}

		public string HZ_InstallationCode { get; set; }
		public string HZ_Trackingid { get; set; }
		public string HZ_Shippingid { get; set; }
		public string HZ_Dispositionid { get; set; }
		public short? HZ_ShippingSeq { get; set; }
		/// <summary>
		/// HZ_Qty, HZ_OriginalQty and HZ_ShippedQty each pair with their own unit string (HZ_UOM,
		/// HZ_OriginalUOM, HZ_ShippedUOM). No conversion between units happens here, so compare
		/// quantities only after checking that the units match.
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
		public short? HZ_Determination { get; set; }
		public string HZ_SplitFrom { get; set; }
		/// <summary>
		/// Adding these cost fields uses lifted nullable arithmetic: 10 + null gives null, not 10,
		/// so totals need GetValueOrDefault or ?? 0 on each term.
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
        public decimal? HZ_RevenuePerUOM { get; set; }
        /// <summary>
        /// String is the same type as string, reached through the System using.
        /// </summary>
        public String HZ_BusinessUnit { get; set; }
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
