/*
 * Describes one applet entry on a mobile menu: display name, optional order in HZ_AppletSeq,
 * applet name, help text and icon bytes.
 */
namespace HazMat.DataObjects
{
    public class HZP_MobileMenusAppletHeader : BaseDataObject
    {
        public string HZ_InstallationCode { get; set; }
        public string HZ_MenuName { get; set; }
        public string HZ_AppDisplayName { get; set; }
        public short? HZ_AppletSeq { get; set; }
        public string HZ_AppletName { get; set; }
        public string HZ_HelpText { get; set; }
        public byte[] HZ_Icon { get; set; }
    }
}
