/*
 * Holds one receive transaction: the run as a string and as an int, the contractor, target zone,
 * label printer, unit type, the storage unit, quantity, reason code, reference, label count and
 * GPS. The gs, gb and PARAM members carry configuration. It has no base class, so no generated id.
 */
namespace HazMat.DataObjects
{
    // dynamic object used in service call - base fields must be the same
    public class ReceiveObject
    {
        public string currentReceiveRun { get; set; }
        public HZP_Business_Cards contractor { get; set; }
        public HZP_Zone zoneToReceiveTo { get; set; }
        public HZP_Printers StorageUnitPrinter { get; set; }
        public HZP_Storage_Unit_Types storageUnitType { get; set; }
        public string storageUnit { get; set; }
        public HZP_Storage_Units storageUnitObject { get; set; }
        /// <summary>
        /// Starts at 1, so a single unit is received unless the quantity is changed.
        /// </summary>
        public int iQuantity { get; set; } = 1;
        /// <summary>
        /// Starts true for the first receive of a session and is meant to be cleared after it.
        /// </summary>
        public bool bFirstTransaction { get; set; } = true;
        public int iReceiveRun { get; set; }
        public HZP_Received_Unit_Reasons ReasonCode { get; set; }
        public string Reference { get; set; }
        public int NumberOfUnitLabels { get; set; }
        public string GPS { get; set; }

        public string gsBUSINESSCARD { get; set; }
        public string PARAM_ZoneToReceiveTo { get; set; }

        public string gsLabelFormatName { get; set; }
        /// <summary>
        /// A short, so it holds at most 32767.
        /// </summary>
        public short giNoOfLabelsRequired { get; set; }
        public string gsPrinterName { get; set; }
        public bool gbUnitAutoCreateFlag { get; set; }
        public string gsUnitType { get; set; }
        public bool gbPROMPTFORREFDATA { get; set; }
    }
}
