/*
 * Holds a site record and turns HZ_Description and HZ_Site into display text; the JsonIgnore label
 * properties are computed on each read and not serialized.
 */
using HazMat.DataObjects;
using MvvmHelpers;
using Newtonsoft.Json;

namespace HazMat.DataObjects
{
	public class HZP_Site : BaseDataObject
	{
		public override string getValue()
		{
			return this.HZ_Site;
		}

		/// <summary>
		/// Format 0 gives "description - site" and 1 gives "site - description"; -1 or any other
		/// number gives just the description, so format 0 equals DescriptionValue and format 1
		/// equals ValueDescription.
		/// </summary>
		public string getDescription(int format = -1)
		{
			if (format == 0)
			{
				return this.HZ_Description + " - " + this.HZ_Site;
			}
			else if (format == 1)
			{
				return this.HZ_Site + " - " + this.HZ_Description;
			}
			return this.HZ_Description;
		}

		[JsonIgnore]
		public string DescriptionValue
		{
			get
			{
				return HZ_Description + " - " + HZ_Site;
			}
		}

		[JsonIgnore]
		public string ValueDescription
		{
			get
			{
				return HZ_Site + " - " + HZ_Description;
			}
		}

		[JsonIgnore]
		public string Description
		{
			get{ return HZ_Description;}
		}
		public string HZ_InstallationCode { get; set; }
		public string HZ_Site { get; set; }
		public string HZ_Description { get; set; }
		public string HZ_BusinessCard { get; set; }
	}
}
