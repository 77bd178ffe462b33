/*
 * Describes one storage unit status code, whether internal and external use are allowed (stored as
 * text), external-use warning text, and a default shipped status.
 */
namespace HazMat.DataObjects
{
    public class HZP_Storage_Unit_Status : BaseDataObject
    {
        public string HZ_InstallationCode { get; set; }
        public string HZ_UnitStatus { get; set; }
        public string HZ_Description { get; set; }
        public string HZ_InternalAllowed { get; set; }
        public string HZ_ExternalAllowed { get; set; }
        public string HZ_ExternalUseWarning { get; set; }
        public string HZ_WarningText { get; set; }
        public string HZ_DefaultShippedStatus { get; set; }
    }
}
