/*
 * Record that ties a waste to a component waste within an installation, with an optional numeric
 * quantity per and a separate fixed-quantity string.
 */
using HazMat.DataObjects.HelperObjects;
using Newtonsoft.Json;

namespace HazMat.DataObjects
{
	public class HZP_Bill_of_Waste : BaseDataObject
	{
		public string HZ_InstallationCode { get; set; }
		public string HZ_Waste { get; set; }
		public string HZ_ComponentWaste { get; set; }
		public decimal? HZ_QtyPer { get; set; }
		public string HZ_QtyPerFixed { get; set; }
	}
}
