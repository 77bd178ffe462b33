/*
 * Holds one hazard class record: installation code, class, description and an image id, all plain
 * strings with no logic.
 */
using HazMat.DataObjects;
using MvvmHelpers;
using Newtonsoft.Json;

namespace HazMat.DataObjects
{
	public class HZP_UN_Hazard_Classes : BaseDataObject
	{
		public string HZ_InstallationCode { get; set; }
		public string HZ_HazardClass { get; set; }
		public string HZ_Description { get; set; }
		public string HZ_Imageid { get; set; }
	}
}
