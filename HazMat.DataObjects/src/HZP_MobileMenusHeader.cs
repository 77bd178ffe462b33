/*
 * Describes one mobile menu with an optional sort position, an inspector flag kept as text, help
 * text and icon bytes.
 */
namespace HazMat.DataObjects
{
    public class HZP_MobileMenusHeader : BaseDataObject
    {
        public string HZ_InstallationCode { get; set; }
        public string HZ_MenuName { get; set; }
        public short? HZ_MenuSeq { get; set; }
        public string HZ_IsInspectorMenu { get; set; }
        public string HZ_HelpText { get; set; }
        public byte[] HZ_Icon { get; set; }
    }
}
