/*
 * Holds one rejected storage unit: the same unit, waste, weight and order fields as
 * HZP_Storage_Unit_Pending, plus when, by whom and why it was rejected. The two types share no
 * base beyond BaseDataObject, so a field added to one does not appear in the other.
 */
using System;

namespace HazMat.DataObjects
{
    public class HZP_Storage_Unit_Rejected : BaseDataObject
    {
        public string HZ_InstallationCode { get; set; }
        public string HZ_Unit { get; set; }
        public string HZ_UnitType { get; set; }
        public string HZ_Waste { get; set; }
        public decimal? HZ_ExpectedWeight { get; set; }
        public string HZ_ExpectedUOM { get; set; }
        public decimal? HZ_ActualWeight { get; set; }
        public string HZ_ActualUOM { get; set; }
        public string HZ_SalesOrderNo { get; set; }
        public string HZ_SalesOrderLineNo { get; set; }
        public string HZ_DrumNo { get; set; }
        public string HZ_ConsignmentNoteNo { get; set; }
        /// <summary>
        /// Nullable, so a row can exist without a rejection date.
        /// </summary>
        public DateTime? HZ_DateRejected { get; set; }
        public string HZ_RejectedBy { get; set; }
        public string HZ_RejectedComment { get; set; }
    }
}
