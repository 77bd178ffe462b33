using System.Collections.Generic;

namespace HazMat.DataObjects
{
    // dynamic object used in service call - base fields must be the same
    public class CycleCountObject : BaseDataObject
    {
        /// <summary>
        /// Zone being counted; CountedUnits may be null until it is filled in.
        /// </summary>
        public HZP_Zone ZoneToCylceCount { get; set; }
        public HZP_Batch_Info FromBatchObject { get; set; }
        public string ToZone { get; set; }
        public List<Storage_Xref_Waste> CountedUnits { get; set; }
        public string GPS { get; set; }
        /// <summary>
        /// Plain flag with no notification; set to mark a failed count.
        /// </summary>
        public bool HasError { get; set; }
    }
}
