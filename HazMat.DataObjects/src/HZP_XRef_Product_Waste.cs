/*
 * Maps a product at a site to a waste code and a zone within an installation.
 */
namespace HazMat.DataObjects
{
    public class HZP_XRef_Product_Waste : BaseDataObject
    {
        public string HZ_InstallationCode { get; set; }
        public string HZ_Site { get; set; }
        public string HZ_Product { get; set; }
        public string HZ_Waste { get; set; }
        public string HZ_Zone { get; set; }
    }
}
