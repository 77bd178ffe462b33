/*
 * Stores a client's next and last identifier for one sequence and identifier type; nothing here
 * generates or advances the values.
 */
namespace HazMat.DataObjects
{
    public class HZP_Client_NextIDs : BaseDataObject
    {
        public string HZ_InstallationCode { get; set; }
        public string HZ_Client { get; set; }
        public int HZ_Seq { get; set; }
        public string HZ_NextIDType { get; set; }
        public string HZ_NextID { get; set; }
        public string HZ_LastID { get; set; }
    }
}
