/*
 * Holds one flat tracking record that combines identifiers, quantities, costs, dates and
 * job-ticket references, with no logic of its own. Unlike the HZT_ row classes, it does not derive
 * from BaseDataObject. Quantities and costs are nullable decimals and dates are nullable
 * DateTimes, so missing values read as null. Arithmetic on them must handle null first, because
 * lifted decimal arithmetic with a null operand yields null.
 */
using System;

namespace HazMat.DataObjects.HelperObjects
{
    public class TrackingIDXrefWasteMaster
    {
        public string HZ_InstallationCode { get; set; } //varchar(20) NULL
            
        public string HZ_Trackingid { get; set; }
            
        public string HZ_Shippingid { get; set; }
            
        public string HZ_Dispositionid { get; set; }
            
        /// <summary>
        /// A nullable short, so the sequence must stay within -32768 to 32767.
        /// </summary>
        public short? HZ_ShippingSeq { get; set; }
            
        /// <summary>
        /// HZ_Qty, HZ_OriginalQty and HZ_ShippedQty are separate values. Nothing here keeps them
        /// consistent, so code that splits or ships a record must update each one itself.
        /// </summary>
        public decimal? HZ_Qty { get; set; }
            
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
        /// The cost fields are nullable decimals. Under lifted operators, a sum such as 10 + null
        /// gives null, not 10, so totals need null handling.
        /// </summary>
        public decimal? HZ_DisposalCost { get; set; }
            
        public decimal? HZ_LaborCost { get; set; }
            
        public decimal? HZ_OverheadCost { get; set; }
            
        public decimal? HZ_InterSiteTransitCost { get; set; }
            
        public decimal? HZ_InternalCost { get; set; }
            
        /// <summary>
        /// The year is held as text, not a number, so sorting and comparing it is by string.
        /// </summary>
        public string HZ_Year { get; set; }
            
        public string HZ_HowCompleted { get; set; }
            
        public string HZ_LotNumber { get; set; }
            
        public string HZ_LabSmallYorN { get; set; }
            
        public string HZ_OriginalPhantom { get; set; }
            
        public string HZ_DRCode { get; set; }
            

        public DateTime? HZ_ShipDispDate { get; set; }
            
        public string HZ_LastUnit { get; set; }
            

        /// <summary>
        /// Nullable, so a record without a compliance date reads null.
        /// </summary>
        public DateTime? HZ_DateTimeCompliance { get; set; }
            
        public string HZ_StateCode { get; set; }
            
        public string HZ_ContainerCode { get; set; }
            
        public decimal? HZ_RevenuePerUOM { get; set; }
            

        public string HZ_BusinessUnit { get; set; }
            
        public string HZ_WIMS_OriginalJobTicketNo { get; set; }
            
        public string HZ_WIMS_CurrentJobTicketNo { get; set; }
            
        public string HZ_WIMS_PreviousJobTicketNo { get; set; }
            
        public string HZ_DisposalRouteid { get; set; }
            
        public string HZ_ReceiptComment { get; set; }
            
        public string HZ_PreviousSite { get; set; }
            
        /// <summary>
        /// The original and current received dates are separate nullable values, and each may be
        /// null on its own.
        /// </summary>
        public DateTime? HZ_OriginalDateReceived { get; set; }
            
        public DateTime? HZ_CurrentDateReceived { get; set; }
            
        public string HZ_Generator { get; set; }
            
        public string HZ_UOM { get; set; }
            

    }
}
