/*
 * Holds one waste definition and its display helpers. getValue returns HZ_Waste, getDescription
 * picks a label by format, and the JsonIgnore label properties give the same combined strings
 * without being serialized. The stored fields mix numeric types: HZ_ConvFactor is double?,
 * HZ_DefaultCost is float? and HZ_LabSmallQty is decimal?.
 */
using HazMat.DataObjects;
using MvvmHelpers;
using Newtonsoft.Json;

namespace HazMat.DataObjects
{
	public class HZP_Waste_Master : BaseDataObject
	{
		/// <summary>
		/// Format 0 gives "description - waste" and 1 gives "waste - description"; anything else,
		/// including the default -1, gives the description alone.
		/// </summary>
		public string getDescription(int format = -1)
		{
			if (format == 0)
			{
				return this.HZ_Description + " - " + this.HZ_Waste;
			}
			else if (format == 1)
			{
				return this.HZ_Waste + " - " + this.HZ_Description;
			}
			return this.HZ_Description;
		}

		[JsonIgnore]
		public string DescriptionValue
		{
			get
			{
				return HZ_Description + " - " + HZ_Waste;
			}
		}

		[JsonIgnore]
		public string ValueDescription
		{
			get
			{
				return HZ_Waste + " - " + HZ_Description;
			}
		}

		[JsonIgnore]
		public string Description
		{
			get{ return this.HZ_Description;}
		}
		public override string getValue()
		{
			return this.HZ_Waste;
		}

		public string HZ_InstallationCode { get; set; }
		public string HZ_Waste { get; set; }
		public string HZ_Description { get; set; }
		public string HZ_EWCCode { get; set; }
		public string HZ_IsHazardous { get; set; }
		public string HZ_UOM { get; set; }

		public string HZ_DefaultUOM { get; set; }
		public string HZ_SecondaryUOM { get; set; }
		/// <summary>
		/// C# has no implicit conversion between decimal and double, so scaling a decimal quantity
		/// by this factor needs an explicit cast; with a null factor the lifted result is null.
		/// </summary>
		public double? HZ_ConvFactor { get; set; }
		public float? HZ_DefaultCost { get; set; }

		public string HZ_LabSmallCode { get; set; }
		public decimal? HZ_LabSmallQty { get; set; }

		public string HZ_Phantom { get; set; }

		public string HZ_ReferenceOnly { get; set; }
		public string HZ_HazardClass { get; set; }
		public string HZ_PackingGroup { get; set; }
		public string HZ_StateCode { get; set; }
		public string HZ_ContainerCode { get; set; }
		public string HZ_DefaultAgeMethod { get; set; }
		public string HZ_DRCode { get; set; }
		public string HZ_UnitType { get; set; }
		public string HZ_InternalFormatName { get; set; }
		public string HZ_ExternalFormatName { get; set; }
		public string HZ_USDOTDescription { get; set; }
		public string HZ_CAS { get; set; }
		/// <summary>
		/// A short?, so it cannot hold values above 32767.
		/// </summary>
		public short? HZ_USDOTRQ { get; set; }
		public string HZ_DefaultSite { get; set; }
		public string HZ_ContractorRef { get; set; }
		public int? HZ_Seq { get; set; }
		/// <summary>
		/// The _YN fields are strings; no conversion to bool is made here.
		/// </summary>
		public string HZ_IsGeneratedInHouse_YN { get; set; }
		public string HZ_IsMixedWaste_YN { get; set; }
		public string HZ_Barcode { get; set; }
		public string HZ_Enabled_YN { get; set; }
		public string HZ_DisposalRouteID { get; set; }
		public string HZ_IsToxic_YN { get; set; }
		public string HZ_IsIgnitable_YN { get; set; }
		public string HZ_IsCorrosive_YN { get; set; }
		public string HZ_IsReactive_YN { get; set; }
		public string HZ_IsAcuteHazardous_YN { get; set; }
		public string HZ_IsToxicityCharacteristic_YN { get; set; }

	}
}
