/*
 * Holds one activity type code and its description as strings.
 */
namespace HazMat.DataObjects
{
    public class HZT_System_Activity_Types : BaseDataObject
    {
        public string HZ_ActivityType { get; set; }
        public string HZ_Description { get; set; }
    }
}
