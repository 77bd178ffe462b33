/*
 * Holds one zone type record. getValue returns HZ_ZoneType, and getDescription and the JsonIgnore
 * label properties join HZ_ZoneType and HZ_Description in either order for display without being
 * serialized.
 */
using HazMat.DataObjects;
using MvvmHelpers;
using Newtonsoft.Json;

namespace HazMat.DataObjects
{
	public class HZP_Zone_Types : BaseDataObject
	{
		public override string getValue()
		{
			return this.HZ_ZoneType;
		}

		/// <summary>
		/// Format 0 matches DescriptionValue and 1 matches ValueDescription; any other value,
		/// including the default -1, returns HZ_Description alone.
		/// </summary>
		public string getDescription(int format = -1)
		{
			if (format == 0)
			{
				return this.HZ_Description + " - " + this.HZ_ZoneType;
			}
			else if (format == 1)
			{
				return this.HZ_ZoneType + " - " + this.HZ_Description;
			}
			return this.HZ_Description;
		}

		[JsonIgnore]
		public string DescriptionValue
		{
			get
			{
				return HZ_Description + " - " + HZ_ZoneType;
			}
		}

		[JsonIgnore]
		public string ValueDescription
		{
			get
			{
				return HZ_ZoneType + " - " + HZ_Description;
			}
		}

		[JsonIgnore]
		public string Description
		{
			get{ return this.HZ_Description;}
		}
		public string HZ_InstallationCode { get; set; }
		public string HZ_ZoneType { get; set; }
		public string HZ_Description { get; set; }
		public string HZ_ComplianceZone { get; set; }
		/// <summary>
		/// Nullable, so null and 0 days stay distinct; the _YN fields below are strings, not bools.
		/// </summary>
		public decimal? HZ_ComplainceDays { get; set; }
		public string HZ_WasherZone { get; set; }
		public string HZ_WasherType { get; set; }
		public string HZ_IsDisposalZone_YN { get; set; }
		public string HZ_DefaultDestroyUnit_YN { get; set; }
		public string HZ_DefaultDRCode { get; set; }
		public string HZ_AccumulationZone_YN { get; set; }
		public string HZ_IsToBeInspected_YN { get; set; }
		public string HZ_InspectionIsMandatory_YN { get; set; }
		public string HZ_InspectUnitQty_YN { get; set; }
		public string HZ_UnitQtyIsMandatory_YN { get; set; }
	}
}
