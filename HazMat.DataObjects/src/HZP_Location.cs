/*
 * Describes a location inside a site and zone. HZ_DefaultDays is a non-nullable decimal, so it
 * reads 0 when not set.
 */
namespace HazMat.DataObjects
{
    public class HZP_Location : BaseDataObject
    {
        public string HZ_InstallationCode { get; set; }
        public string HZ_Site { get; set; }
        public string HZ_Zone { get; set; }
        public string HZ_Location { get; set; }
        public string HZ_Description { get; set; }
        public decimal HZ_DefaultDays { get; set; }
    }
}
