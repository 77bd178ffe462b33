/*
 * Holds one storage unit type record with its display helpers. getValue and Value both return
 * HZ_UnitType, and the JsonIgnore label properties pair it with HZ_Description without being
 * serialized. Several numeric fields are non-nullable here, so a new instance, or input that omits
 * them, leaves 0 rather than null.
 */
using HazMat.DataObjects;
using MvvmHelpers;
using Newtonsoft.Json;

namespace HazMat.DataObjects
{
	public class HZP_Storage_Unit_Types : BaseDataObject
	{
		/// <summary>
		/// format is ignored; the result is always HZ_Description.
		/// </summary>
		public string getDescription(int format = -1)
		{
			return this.HZ_Description;
		}

		[JsonIgnore]
		public string Description
		{
			get
			{
				return this.HZ_Description;
			}
		}

		[JsonIgnore]
		public string DescriptionValue
		{
			get
			{
				return HZ_Description + " - " + HZ_UnitType;
			}
		}

		[JsonIgnore]
		public string ValueDescription
		{
			get
			{
				return HZ_UnitType + " - " + HZ_Description;
			}
		}

		/// <summary>
		/// Same string as getValue, offered as a property.
		/// </summary>
		[JsonIgnore]
		public string Value
		{
			get{ return this.HZ_UnitType;}
		}

		public override string getValue()
		{
			return this.HZ_UnitType;
		}
		public string HZ_InstallationCode { get; set; }
		public string HZ_UnitType { get; set; }
		public string HZ_Description { get; set; }
		/// <summary>
		/// HZP_Storage_Units declares HZ_Tare, HZ_CubicSpace, HZ_MaxTrackedItems and HZ_MaxQty as
		/// nullable. Copying from a type to a unit therefore converts implicitly, while copying
		/// back needs an explicit cast that throws on null.
		/// </summary>
		public decimal HZ_Tare { get; set; }
		public string HZ_TareUOM { get; set; }
		public string HZ_NamePrefix { get; set; }
		public short HZ_NextUnitLength { get; set; }
		public string HZ_CleaningNeeded { get; set; }
		public string HZ_SplitByCreate { get; set; }
		public string HZ_ShippingDescription { get; set; }
		public string HZ_LabSmallCode { get; set; }
		public string HZ_IsLabPack { get; set; }
		public string HZ_ManifestUnitTypeCode { get; set; }
		public string HZ_InternalFormatName { get; set; }
		public string HZ_ExternalFormatName { get; set; }
		public decimal HZ_QuantityofLabels { get; set; }
		public decimal HZ_DefaultDays { get; set; }
		public string HZ_DomesticWaste { get; set; }
		public short? HZ_PercentLoadLimit { get; set; }
		public string HZ_ControlledUnit { get; set; }
		public string HZ_PermanentUnit { get; set; }
		public string HZ_DefaultStatus { get; set; }
		public decimal HZ_CubicSpace { get; set; }
		public string HZ_ComplainceTank { get; set; }
		public short HZ_MaxTrackedItems { get; set; }
		public decimal HZ_MaxQty { get; set; }
		public string HZ_ExclusionList { get; set; }
		public string HZ_IsOverPack { get; set; }
		public string HZ_DRCode { get; set; }
		/// <summary>
		/// Raw image bytes; null when none has been set.
		/// </summary>
		public byte[] HZ_Image { get; set; }
		public string HZ_BottomlessUnit_YN { get; set; }
		public string HZ_IsBulk_YN { get; set; }
	}
}
