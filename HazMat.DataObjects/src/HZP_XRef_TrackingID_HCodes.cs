/*
 * Pairs a tracking id with one HCode under an installation code, as three plain strings.
 */
using HazMat.DataObjects;
using MvvmHelpers;
using Newtonsoft.Json;

namespace HazMat.DataObjects
{
	public class HZP_XRef_TrackingID_HCodes : BaseDataObject
	{
		public string HZ_InstallationCode { get; set; }
		public string HZ_TrackingID { get; set; }
		public string HZ_HCode { get; set; }
	}
}
