/*
 * Holds a label reprint request: the storage unit as a string and as an object, the printer and
 * the label count. The gs, gi and gb members carry configuration for format, count, printer choice
 * and top-hazard setting. It has no base class, so no generated id.
 */
namespace HazMat.DataObjects
{
    // dynamic object used in service call - base fields must be the same
    public class ReprintLabelObject
    {
        public string storageUnit { get; set; }
        public HZP_Storage_Units storageUnitObject { get; set; }

        public HZP_Printers StorageUnitPrinter { get; set; }
        public int NumberOfUnitLabels { get; set; }


        // config params
        public string gsParamLabelFormatName { get; set; }
        public string gsParamFLAGInternalExternalLabel { get; set; }
        /// <summary>
        /// A short, unlike NumberOfUnitLabels, so the two counts differ in range.
        /// </summary>
        public short giParamNumOfUnitLabels { get; set; }
        public string gsPrinterToUse { get; set; }
        public string gsUnitToUse { get; set; }

        public bool gbOfferReprint { get; set; }
        public bool gbPrintersForAllSite { get; set; }
        public bool gbSetTopHazard { get; set; }
    }
}
