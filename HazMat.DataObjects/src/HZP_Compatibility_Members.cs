/*
 * Links one waste code to one compatibility group within an installation.
 */
namespace HazMat.DataObjects
{
    public class HZP_Compatibility_Members : BaseDataObject
    {
        public string HZ_InstallationCode { get; set; }
        public string HZ_Waste { get; set; }
        public string HZ_CompatibilityGroup { get; set; }
    }
}
