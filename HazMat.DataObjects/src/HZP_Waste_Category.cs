/*
 * Holds a waste category row of five strings: installation code, category, site, description and
 * segregation code, with no logic.
 */
using HazMat.DataObjects;
using MvvmHelpers;
using Newtonsoft.Json;
namespace HazMat.DataObjects
{
	public class HZP_Waste_Category : BaseDataObject
	{
		public string HZ_InstallationCode { get; set; }
		public string HZ_Category { get; set; }
		public string HZ_Site { get; set; }
		public string HZ_Description { get; set; }
		public string HZ_SegregationCode { get; set; }
	}
}
