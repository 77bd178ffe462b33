/*
 * Holds one named parameter of an applet on a mobile menu: its description, a default flag stored
 * as text, and its value.
 */
namespace HazMat.DataObjects
{
    public class HZP_MobileMenusAppletDetails : BaseDataObject
    {
        public string HZ_InstallationCode { get; set; }
        public string HZ_MenuName { get; set; }
        public string HZ_AppDisplayName { get; set; }
        public string HZ_ParamName { get; set; }
        public string HZ_ParamDesc { get; set; }
        public string HZ_HasDefaultValue { get; set; }
        public string HZ_ParamValue { get; set; }
    }
}
