/*
 * Links a site and zone to a waste under an installation code, as four plain strings with no
 * checks.
 */
using HazMat.DataObjects;
using MvvmHelpers;
using Newtonsoft.Json;

namespace HazMat.DataObjects
{
	public class HZP_XRef_Zone_Waste : BaseDataObject
	{
		public string HZ_InstallationCode { get; set; }
		public string HZ_Site { get; set; }
		public string HZ_Zone { get; set; }
		public string HZ_Waste { get; set; }
	}
}
