/*
 * Holds one storage unit record as plain settable properties, with no methods or display helpers.
 * Every value-typed property is nullable, so null marks a value never assigned, distinct from zero
 * or a real date, and arithmetic on these fields yields null when any operand is null. Links such
 * as HZ_Site, HZ_Zone, HZ_UnitType, HZ_InUnit and HZ_TopUnit are strings only; nothing here checks
 * that they match existing records.
 */
using System;
using HazMat.DataObjects;
using MvvmHelpers;
using Newtonsoft.Json;

namespace HazMat.DataObjects
{
	public class HZP_Storage_Units : BaseDataObject
	{
		public string HZ_InstallationCode { get; set; }
		public string HZ_Unit { get; set; }
		public string HZ_Site { get; set; }
		public string HZ_Zone { get; set; }
		public string HZ_Location { get; set; }
		public string HZ_UnitType { get; set; }
		public string HZ_InUnit { get; set; }
		public string HZ_TopUnit { get; set; }
		/// <summary>
		/// Nullable here but non-nullable on HZP_Storage_Unit_Types, so a plain assignment copies a
		/// type's value in. Reading it back as decimal needs a null check, since casting a null
		/// decimal? throws InvalidOperationException.
		/// </summary>
		public decimal? HZ_Tare { get; set; }
		public string HZ_TareUOM { get; set; }
		public string HZ_CleaningNeeded { get; set; }
		public string HZ_Clean { get; set; }
		public string HZ_TopHazard { get; set; }
		/// <summary>
		/// The DateTime? fields are independent and nothing here orders them; for example,
		/// HZ_DateTimeShipped may be set while HZ_DateTimeCreated is null.
		/// </summary>
		public DateTime? HZ_DateTimeCreated { get; set; }
		public DateTime? HZ_DateTimeCleaned { get; set; }
		public DateTime? HZ_DateTimeShipped { get; set; }
		public DateTime? HZ_DateTimeOldest { get; set; }
		public DateTime? HZ_DateTimeActive { get; set; }
		public DateTime? HZ_DateTimeMax { get; set; }
		public DateTime? HZ_DateTimeLastSeen { get; set; }
		public DateTime? HZ_DateTimeCompliance { get; set; }
		public decimal? HZ_ComplianceDays { get; set; }
		public string HZ_Reference { get; set; }
		public string HZ_Shippingid { get; set; }
		public string HZ_Dispositionid { get; set; }
		public int? HZ_Seq { get; set; }
		public decimal? HZ_DefaultDays { get; set; }
		public string HZ_DomesticWaste { get; set; }
		public short? HZ_PercentLoadLimit { get; set; }
		public string HZ_LastWaste { get; set; }
		public string HZ_Color { get; set; }
		public string HZ_Serial { get; set; }
		public string HZ_Comments { get; set; }
		public string HZ_Manufacturer { get; set; }
		public DateTime? HZ_DateManufactured { get; set; }
		public DateTime? HZ_DateLastCertification { get; set; }
		public DateTime? HZ_DateNextCertification { get; set; }
		public string HZ_UnitStatus { get; set; }
		public string HZ_CertificationReference { get; set; }
		public string HZ_PlannedShippingid { get; set; }
		public decimal? HZ_CubicSpace { get; set; }
		public string HZ_ComplianceTank { get; set; }
		public DateTime? HZ_MoveSignoffObtained { get; set; }
		public string HZ_MoveSignoffUser { get; set; }
		public short? HZ_MaxTrackedItems { get; set; }
		public decimal? HZ_MaxQty { get; set; }
		public string HZ_BusinessUnit { get; set; }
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
		/// Percentages are stored as given: no 0 to 100 range is enforced, and 0.5 versus 50 is not
		/// normalized.
		/// </summary>
		public decimal? HZ_Percentage_Toxic { get; set; }
		public decimal? HZ_Percentage_VToxic { get; set; }
		public decimal? HZ_Percentage_Acrylo { get; set; }
		public decimal? HZ_Percentage_Methanol { get; set; }
		/// <summary>
		/// Fields ending in _YN are strings, not bools, so any text or null can be stored, and
		/// callers must compare the text themselves.
		/// </summary>
		public string HZ_Flammable_YN { get; set; }
		public string HZ_EmptyUnit_YN { get; set; }
		public string HZ_WIMS_OriginalWasteProfileID { get; set; }
		public string HZ_WIMS_OriginalJobTicketNo { get; set; }
		public string HZ_BottomlessUnit_YN { get; set; }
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
		public string HZ_Uploaded_YN { get; set; }
	}
}
