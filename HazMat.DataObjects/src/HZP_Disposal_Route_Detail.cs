/*
 * Places a site and zone at position HZ_Seq within the route named by HZ_RouteID.
 */
namespace HazMat.DataObjects
{
    public class HZP_Disposal_Route_Detail : BaseDataObject
    {
        public string HZ_InstallationCode { get; set; }
        public string HZ_RouteID { get; set; }
        public string HZ_Site { get; set; }
        public string HZ_Zone { get; set; }
        public int HZ_Seq { get; set; }

    }
}
