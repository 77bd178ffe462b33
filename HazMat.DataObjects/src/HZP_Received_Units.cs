/*
 * One line within a receive run: the run, given both as an int and as a string, a sequence number
 * within the run, the unit and its type, an optional quantity, a reason code and a reference.
 */
namespace HazMat.DataObjects
{
    public class HZP_Received_Units : BaseDataObject
    {
        public string HZ_ReceiveRunString { get; set; }
        public string HZ_InstallationCode { get; set; }
        public int HZ_ReceiveRun { get; set; }
        /// <summary>
        /// Together with HZ_ReceiveRun this orders the units received in a single run.
        /// </summary>
        public int HZ_ReceiveSeq { get; set; }
        public string HZ_UnitType { get; set; }
        public string HZ_Unit { get; set; }
        public short? HZ_UnitQty { get; set; }
        public string HZ_ReasonCode { get; set; }
        public string HZ_Reference { get; set; }
    }
}
