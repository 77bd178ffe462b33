/*
 * Pairs a waste with one UN number under an installation code, as three plain strings.
 */
using HazMat.DataObjects;
using MvvmHelpers;
using Newtonsoft.Json;

namespace HazMat.DataObjects
{
	public class HZP_XRef_Waste_UNNumbers : BaseDataObject
	{
		public string HZ_InstallationCode { get; set; }
		public string HZ_Waste { get; set; }
		public string HZ_UNNumber { get; set; }
	}
}
