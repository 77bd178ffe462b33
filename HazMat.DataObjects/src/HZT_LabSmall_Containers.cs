/*
 * Holds a container code and a description with display helpers; getDescription ignores format and
 * returns HZ_Description.
 */
using HazMat.DataObjects;
using MvvmHelpers;
using Newtonsoft.Json;
namespace HazMat.DataObjects
{
	/// <summary>
	/// Does not override getValue, so callers of it get BaseDataObject's behavior rather than
	/// HZ_ContainerCode.
	/// </summary>
	public class HZT_LabSmall_Containers : BaseDataObject
	{
		public string HZ_ContainerCode { get; set; }
		public string HZ_Description { get; set; }

		public string getDescription(int format = -1)
		{
			return this.HZ_Description;
		}

		[JsonIgnore]
		public string DescriptionValue
		{
			get
			{
				return HZ_Description + " - " + HZ_ContainerCode;
			}
		}

		[JsonIgnore]
		public string ValueDescription
		{
			get
			{
				return HZ_ContainerCode + " - " + HZ_Description;
			}
		}

		[JsonIgnore]
		public string Description
		{
			get { return HZ_Description; }
		}
	}
}
