/*
 * Describes one menu entry under a parent menu: display name, optional order, type and applet
 * name. HZ_IconName is typed object, so callers must cast it.
 */
namespace HazMat.DataObjects
{
    public class HazMatMenuOption : BaseDataObject
    {
        public string HZ_InstallationCode { get; set; }
        public string HZ_ParentMenuName { get; set; }
        public string HZ_MenuName { get; set; }
        public string HZ_DisplayName { get; set; }
        public short? HZ_Seq { get; set; }
        public string HZ_MenuType { get; set; }
        public string HZ_AppletName { get; set; }
        public object HZ_IconName { get; set; }
    }
}
