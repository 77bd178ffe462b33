/*
 * Holds one pending storage unit with expected and actual weights, each paired with its own unit
 * of measure, plus sales order, line, drum and consignment references.
 */
namespace HazMat.DataObjects
{
    public class HZP_Storage_Unit_Pending : BaseDataObject
    {
        public string HZ_InstallationCode { get; set; }
        public string HZ_Unit { get; set; }
        public string HZ_UnitType { get; set; }
        public string HZ_Waste { get; set; }
        /// <summary>
        /// Both weights are nullable decimals, so each can be absent independently.
        /// </summary>
        public decimal? HZ_ExpectedWeight { get; set; }
        public string HZ_ExpectedUOM { get; set; }
        public decimal? HZ_ActualWeight { get; set; }
        public string HZ_ActualUOM { get; set; }
        public string HZ_SalesOrderNo { get; set; }
        public string HZ_SalesOrderLineNo { get; set; }
        public string HZ_DrumNo { get; set; }
        public string HZ_ConsignmentNoteNo { get; set; }
    }
}
