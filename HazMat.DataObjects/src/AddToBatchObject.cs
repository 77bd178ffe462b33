using System.Collections.Generic;

namespace HazMat.DataObjects
{
    // dynamic object used in service call - base fields must be the same
    public class AddToBatchObject : BaseDataObject
    {
        /// <summary>
        /// Starts as an empty list rather than null, so items can be added at once and the list
        /// serializes as empty.
        /// </summary>
        public List<HZP_Storage_Units> listContainerObjects { get; set; } = new List<HZP_Storage_Units>();
        public HZP_Batch_Info batchInfoObject { get; set; }
        /// <summary>
        /// Sent along with the batch so the backend knows whether to run in sequence mode.
        /// </summary>
        public bool PARAM_RunInSequenceMode { get; set; }
    }
}
