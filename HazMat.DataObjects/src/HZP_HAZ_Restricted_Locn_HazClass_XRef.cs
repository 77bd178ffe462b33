/*
 * Pairs a site, zone and location with a hazard class, one row per combination, as a plain data
 * record.
 */
namespace HazMat.DataObjects
{
    public class HZP_HAZ_Restricted_Locn_HazClass_XRef : BaseDataObject
    {
        public string HZ_InstallationCode { get; set; }
        public string HZ_Site { get; set; }
        public string HZ_Zone { get; set; }
        public string HZ_Location { get; set; }
        public string HZ_HazardClass { get; set; }
    }
}
