/*
 * Declares two plain record classes: a waste-to-HCode pairing keyed by installation code, and a
 * dangerous goods list row of transport fields with an integer sort order.
 */
using HazMat.DataObjects;
using MvvmHelpers;
using Newtonsoft.Json;

namespace HazMat.DataObjects
{
	public class HZP_XRef_Waste_HCodes : BaseDataObject
	{
		public string HZ_InstallationCode { get; set; }
		public string HZ_Waste { get; set; }
		public string HZ_HCode { get; set; }
	}

    /// <summary>
    /// Unlike the other classes here, it has no installation code field.
    /// </summary>
    public class HZT_DangerousGoodsList : BaseDataObject
    {
        /// <summary>
        /// Non-nullable, so a row created or read without this value holds 0.
        /// </summary>
        public int HZ_SortOrder { get; set; }
        public string HZ_Symbols { get; set; }
        public string HZ_PropperShippingName { get; set; }
        public string HZ_HazardClass { get; set; }
        public string HZ_UNNumber { get; set; }
        public string HZ_PackingGroup { get; set; }
        public string HZ_Label { get; set; }
        public string HZ_SpecialProvisions { get; set; }
        public string HZ_Exception { get; set; }
        public string HZ_NonBulk { get; set; }
        public string HZ_Bulk { get; set; }
        public string HZ_PassengerAir { get; set; }
        public string HZ_CargoAir { get; set; }
        public string HZ_Vessel { get; set; }
        public string HZ_VesselSP { get; set; }
    }
}
