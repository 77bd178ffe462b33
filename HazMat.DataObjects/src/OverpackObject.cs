using System.Collections.Generic;

namespace HazMat.DataObjects
{
    // dynamic object used in service call - base fields must be the same
    public class OverpackObject : BaseDataObject
    {
        /// <summary>
        /// Unit that receives the overpacked units, kept as both an id and the full row.
        /// </summary>
        public string IntoUnit { get; set; }
        public Storage_Xref_Waste IntoUnitObject { get; set; }
        /// <summary>
        /// Both lists may be null until filled; they hold units added to and removed from the
        /// overpack.
        /// </summary>
        public List<Storage_Xref_Waste> packedUnitsAdded { get; set; }
        public List<Storage_Xref_Waste> packedUnitsRemoved { get; set; }
        public string GPS { get; set; }
        public bool HasError { get; set; }

        // PC-163 "Allowed Waste Codes" during Overpack gsAllowedWaste
        public string gsAllowedWaste { get; set; }

    }
}
