/*
 * Holds one zone record with display helpers. getValue returns HZ_Zone, and getDescription selects
 * a label by format. The JsonIgnore properties LongDescription, DescriptionValue, ValueDescription
 * and Description build text from HZ_Zone and HZ_Description on each read and are not serialized.
 */
using System;
using HazMat.DataObjects;
using MvvmHelpers;
using Newtonsoft.Json;

namespace HazMat.DataObjects
{
	public class HZP_Zone : BaseDataObject
	{
		public override string getValue()
		{
			return this.HZ_Zone;
		}

		[JsonIgnore]
		public string LongDescription
		{
			get
			{
				// Produces the same text as ValueDescription and getDescription(1). A null part
				// becomes empty text, so HZ_Zone "Z1" with no description gives "Z1 - ".
				return HZ_Zone + " - " + HZ_Description;
			}
		}

		/// <summary>
		/// Format 0 gives "description - zone" and 1 gives "zone - description"; anything else
		/// gives the description alone.
		/// </summary>
		public string getDescription(int format = -1)
		{
			if (format == 0)
			{
				return this.HZ_Description + " - " + this.HZ_Zone;
			}
			else if (format == 1)
			{
				return this.HZ_Zone + " - " + this.HZ_Description;
			}
			return this.HZ_Description;
		}

		[JsonIgnore]
		public string DescriptionValue
		{
			get
			{
				return HZ_Description + " - " + HZ_Zone;
			}
		}

		[JsonIgnore]
		public string ValueDescription
		{
			get
			{
				return HZ_Zone + " - " + HZ_Description;
			}
		}

		[JsonIgnore]
		public string Description
		{
			get{ return HZ_Description;}
		}
		public string HZ_InstallationCode { get; set; }
		public string HZ_Site { get; set; }
		public string HZ_Zone { get; set; }
		public string HZ_Description { get; set; }
		public string HZ_LocationReqd { get; set; }
		public string HZ_Dept { get; set; }
		public string HZ_Waste { get; set; }
		public string HZ_WasteDesc { get; set; }
		public string HZ_HazOnly { get; set; }
		public string HZ_NonHazOnly { get; set; }
		/// <summary>
		/// HZ_DefaultDays and HZ_CubicSpace are non-nullable, so a zone created or read without
		/// them holds 0, unlike the nullable fields on HZP_Storage_Units.
		/// </summary>
		public decimal HZ_DefaultDays { get; set; }
		public string HZ_Active { get; set; }
		public string HZ_SiteRoute { get; set; }
		public short? HZ_SiteRouteSeq { get; set; }
		public string HZ_PickUpBizCard { get; set; }
		public string HZ_ZoneType { get; set; }
		public DateTime? HZ_DateTimeLastSeen { get; set; }
		public string HZ_ComplianceEmail { get; set; }
		public string HZ_Reference { get; set; }
		public string HZ_MoveSignoffNeeded { get; set; }
		public string HZ_PickupActive { get; set; }
		public string HZ_ResetPickupActive { get; set; }
		public decimal HZ_CubicSpace { get; set; }
		public string HZ_DestroyUnit_YN { get; set; }
		public string HZ_DRCode { get; set; }
		public string HZ_IsToBeInspected_YN { get; set; }
		public string HZ_InspectionIsMandatory_YN { get; set; }
		public string HZ_InspectUnitQty_YN { get; set; }
		public string HZ_UnitQtyIsMandatory_YN { get; set; }
		public string HZ_ExcludeFromInventory_YN { get; set; }
	}
}
