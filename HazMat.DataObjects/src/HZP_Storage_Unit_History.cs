/*
 * Holds a snapshot of one storage unit's state as plain settable properties: identity and
 * placement, nesting, tare and capacity, lifecycle timestamps, compliance, certification, shipping
 * and disposal, sign-off, label printing, load verification, acceptance and order references.
 * Every member can be left unset, because strings default to null and each date, amount, count and
 * limit is a nullable value type. The class enforces no relation between fields, so keeping them
 * consistent is up to whatever fills it.
 */
using System;

namespace HazMat.DataObjects
{
    public class HZP_Storage_Unit_History : BaseDataObject
    {
        public string HZ_InstallationCode { get; set; }
        /// <summary>
        /// The same transaction group property name also appears on HZP_TrackingID_History.
        /// </summary>
        public string HZ_TransGroupID { get; set; }
        public string HZ_Unit { get; set; }
        public string HZ_Site { get; set; }
        public string HZ_Zone { get; set; }
        public string HZ_Location { get; set; }
        public string HZ_UnitType { get; set; }
        /// <summary>
        /// HZ_InUnit and HZ_TopUnit are plain strings, and nothing here checks that they name
        /// existing units.
        /// </summary>
        public string HZ_InUnit { get; set; }
        public string HZ_TopUnit { get; set; }
        /// <summary>
        /// The tare value and its unit of measure are separate fields, so a tare is only meaningful
        /// when read together with HZ_TareUOM.
        /// </summary>
        public decimal? HZ_Tare { get; set; }
        public string HZ_TareUOM { get; set; }
        public string HZ_CleaningNeeded { get; set; }
        public string HZ_Clean { get; set; }
        public string HZ_TopHazard { get; set; }
        /// <summary>
        /// Each lifecycle timestamp is independently nullable, and no ordering between them is
        /// enforced here.
        /// </summary>
        public DateTime? HZ_DateTimeCreated { get; set; }
        public DateTime? HZ_DateTimeCleaned { get; set; }
        public DateTime? HZ_DateTimeShipped { get; set; }
        public DateTime? HZ_DateTimeOldest { get; set; }
        public DateTime? HZ_DateTimeActive { get; set; }
        public DateTime? HZ_DateTimeMax { get; set; }
        public DateTime? HZ_DateTimeLastSeen { get; set; }
        public DateTime? HZ_DateTimeCompliance { get; set; }
        /// <summary>
        /// A nullable decimal, so fractional day counts can be stored and an unset count stays
        /// distinct from zero.
        /// </summary>
        public decimal? HZ_ComplianceDays { get; set; }
        public string HZ_Reference { get; set; }
        public string HZ_Shippingid { get; set; }
        public string HZ_Dispositionid { get; set; }
        public int? HZ_Seq { get; set; }
        public decimal? HZ_DefaultDays { get; set; }
        public string HZ_DomesticWaste { get; set; }
        /// <summary>
        /// Int16? bounds the load-limit percentage only by type, to -32768..32767; no 0 to 100
        /// range is enforced here.
        /// </summary>
        public Int16? HZ_PercentLoadLimit { get; set; }
        public string HZ_LastWaste { get; set; }
        public string HZ_Color { get; set; }
        public string HZ_Serial { get; set; }
        public string HZ_Comments { get; set; }
        public string HZ_Manufacturer { get; set; }
        public DateTime? HZ_DateManufactured { get; set; }

        /// <summary>
        /// Last and next certification dates are separate values, and nothing here derives one from
        /// the other.
        /// </summary>
        public DateTime? HZ_DateLastCertification { get; set; }

        public DateTime? HZ_DateNextCertification { get; set; }

        public string HZ_UnitStatus { get; set; }
        public string HZ_CertificationReference { get; set; }
        public string HZ_PlannedShippingid { get; set; }
        public decimal? HZ_CubicSpace { get; set; }
        public string HZ_ComplianceTank { get; set; }
        /// <summary>
        /// The sign-off timestamp and user are independent properties, so either can be set without
        /// the other.
        /// </summary>
        public DateTime? HZ_MoveSignoffObtained { get; set; }
        public string HZ_MoveSignoffUser { get; set; }
        public Int16? HZ_MaxTrackedItems { get; set; }
        public decimal? HZ_MaxQty { get; set; }
        public string HZ_BusinessUnit { get; set; }

        /// <summary>
        /// Current job ticket; the original ticket is kept separately in
        /// HZ_WIMS_OriginalJobTicketNo.
        /// </summary>
        public string HZ_WIMS_CurrentJobTicketNo { get; set; }

        public string HZ_DisposalRouteid { get; set; }

        public string HZ_ReceiptComment { get; set; }

        public string HZ_LotNumber { get; set; }
        public string HZ_Campaign { get; set; }
        public string HZ_IsDestroyed_YN { get; set; }

        public string HZ_DRCode { get; set; }
        public DateTime? HZ_DateTimeDisposed { get; set; }
        public string HZ_Material_Type { get; set; }
        public string HZ_GPS { get; set; }
        /// <summary>
        /// The four percentages are nullable decimals with no range check, so this class accepts
        /// values outside 0 to 100 and totals above 100.
        /// </summary>
        public decimal? HZ_Percentage_Toxic { get; set; }
        public decimal? HZ_Percentage_VToxic { get; set; }
        public decimal? HZ_Percentage_Acrylo { get; set; }
        public decimal? HZ_Percentage_Methanol { get; set; }
        /// <summary>
        /// The _YN-suffixed fields are plain strings, and their allowed values are not constrained
        /// in this class.
        /// </summary>
        public string HZ_Flammable_YN { get; set; }
        public string HZ_EmptyUnit_YN { get; set; }
        public string HZ_WIMS_OriginalWasteProfileID { get; set; }
        public string HZ_WIMS_OriginalJobTicketNo { get; set; }
        public string HZ_BottomlessUnit_YN { get; set; }

        /// <summary>
        /// Label printing and load verification each pair a timestamp with a user, and load
        /// verification also keeps its own shipping ID.
        /// </summary>
        public DateTime? HZ_DateLabelLastPrinted { get; set; }
        public string HZ_LabelLastPrintedBy { get; set; }
        public string HZ_LoadVerified_ShippingID { get; set; }
        public DateTime? HZ_LoadVerified_Date { get; set; }
        public string HZ_LoadVerified_By { get; set; }
        public DateTime? HZ_DateAccepted { get; set; }
        public string HZ_AcceptedBy { get; set; }
        public string HZ_AcceptedComment { get; set; }
        public string HZ_SalesOrderNo { get; set; }
        public string HZ_SalesOrderLineNo { get; set; }
        public string HZ_DrumNo { get; set; }
        public string HZ_ConsignmentNoteNo { get; set; }

        /// <summary>
        /// The upload flag is another unconstrained string.
        /// </summary>
        public string HZ_Uploaded_YN { get; set; }
    }
}
