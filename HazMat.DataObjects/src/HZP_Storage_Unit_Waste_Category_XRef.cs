/*
 * Pairs an HZ_Unit with an HZ_Category under one installation code; all three are plain strings
 * with no checks.
 */
using HazMat.DataObjects;
using MvvmHelpers;
using Newtonsoft.Json;

namespace HazMat.DataObjects
{
	public class HZP_Storage_Unit_Waste_Category_XRef : BaseDataObject
	{
		public string HZ_InstallationCode { get; set; }
		public string HZ_Unit { get; set; }
		public string HZ_Category { get; set; }
	}
}
