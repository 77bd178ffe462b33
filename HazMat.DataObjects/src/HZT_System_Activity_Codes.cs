/*
 * Holds one activity code with its description, message string, rejected flag and activity type,
 * all as plain strings.
 */
namespace HazMat.DataObjects
{
    public class HZT_System_Activity_Codes : BaseDataObject
    {
        public string HZ_ActivityCode { get; set; }
        public string HZ_Description { get; set; }
        public string HZ_MessageString { get; set; }
        public string HZ_RejectedFlag { get; set; }
        public string HZ_ActivityType { get; set; }
    }
}
