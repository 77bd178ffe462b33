/*
 * Holds one scale record as settable properties and exposes it for display. getValue returns
 * HZ_Scales, and Description, DescriptionValue and ValueDescription build labels from
 * HZ_Description and HZ_Scales. The three label properties carry JsonIgnore, so Newtonsoft.Json
 * leaves them out of serialized output and only the stored HZ_ properties travel.
 */
using HazMat.DataObjects;
using MvvmHelpers;
using Newtonsoft.Json;

namespace HazMat.DataObjects
{
	public class HZP_Scales : BaseDataObject
	{
		/// <summary>
		/// Ignores format and always returns HZ_Description, unlike the site and zone classes,
		/// where 0 and 1 pick a combined label.
		/// </summary>
		public string getDescription(int format = -1)
		{
			return this.HZ_Description;
		}

		[JsonIgnore]
		public string DescriptionValue
		{
			get
			{
				// A null part concatenates as empty text, so HZ_Description "Dock" with a null
				// HZ_Scales gives "Dock - ".
				return HZ_Description + " - " + HZ_Scales;
			}
		}

		[JsonIgnore]
		public string ValueDescription
		{
			get
			{
				return HZ_Scales + " - " + HZ_Description;
			}
		}

		[JsonIgnore]
		public string Description
		{
			get{ return HZ_Description;}
		}
		public override string getValue()
		{
			return this.HZ_Scales;
		}

		public string HZ_InstallationCode { get; set; }
		public string HZ_Scales { get; set; }
		public string HZ_Description { get; set; }
		public decimal? HZ_MaxWeight { get; set; }
		public decimal? HZ_MinWeight { get; set; }
		public string HZ_ComPort { get; set; }
		public string HZ_Baud { get; set; }
		public string HZ_Parity { get; set; }
		public string HZ_DataBits { get; set; }
		public string HZ_StopBits { get; set; }
		public string HZ_Client { get; set; }
		public string HZ_UOM { get; set; }
		public string HZ_Solicit { get; set; }
		public string HZ_TxEom { get; set; }
		public string HZ_RxEom { get; set; }
		public short? HZ_Timeout { get; set; }
		public string HZ_StabilityCheck { get; set; }
		public string HZ_StabilityCheckRev { get; set; }
		public short? HZ_StripStart { get; set; }
		public short? HZ_StripEnd { get; set; }
		public string HZ_StripDecimals { get; set; }
		public string HZ_StripPoint { get; set; }
		public string HZ_MacAddress { get; set; }
		public string HZ_NetworkAddress { get; set; }
		public string HZ_TransmitType { get; set; }
		public string HZ_Site { get; set; }
		public short? HZ_identicalReads { get; set; }
		public string HZ_TareIncluded { get; set; }
	}
}
