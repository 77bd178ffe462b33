/*
 * Places a submenu under a main menu at the optional position HZ_SubSeq.
 */
namespace HazMat.DataObjects
{
    public class HZP_MobileMenusSubMenuDetails : BaseDataObject
    {
        public string HZ_InstallationCode { get; set; }
        public string HZ_MainMenuName { get; set; }
        public string HZ_SubMenuName { get; set; }
        public short? HZ_SubSeq { get; set; }
    }
}
