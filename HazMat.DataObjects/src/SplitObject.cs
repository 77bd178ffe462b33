/*
 * Carries one split between two units: source and target unit codes and objects, quantity, split
 * type, label count and printer, target unit type, unit of measure and a tare flag, plus
 * gs/gb/gi/gd-prefixed settings. It has no base class and holds values only.
 */
namespace HazMat.DataObjects
{
    public class SplitObject
    {
        public string FromUnit { get; set; }
        public HZP_Storage_Units FromStorageUnitObject { get; set; }
        public string ToUnit { get; set; }
        public HZP_Storage_Units ToStorageUnitObject { get; set; }
        /// <summary>
        /// SplitQty and gdSplitQty are separate doubles, and nothing here keeps them equal.
        /// </summary>
        public double SplitQty { get; set; }
        /// <summary>
        /// The split type is a bare int, and the meaning of each value is not defined in this
        /// class.
        /// </summary>
        public int SplitType { get; set; }
        public int NumOfLabeles { get; set; }
        public HZP_Printers StorageUnitPrinter { get; set; }
        public HZP_Storage_Unit_Types ToStorageUnitType { get; set; }
        public HZT_UOM_Types UOM { get; set; }
        public bool IncTare { get; set; }

        public bool gbAutoGenStorageUnit { get; set; }
        public string gsInternalOrExternalLabel { get; set; }
        public bool gbFirstInFirstOut { get; set; }
        public string gsFromStorageUnit { get; set; }
        public string gsLabelFormat { get; set; }
        public int giNumOfLabels { get; set; }
        public string gsPrinter { get; set; }
        public string gsToStorageLocation { get; set; }
        public string gsToStorageUnit { get; set; }
        public string gsToStorageUnitType { get; set; }
        public string gsToWasteZone { get; set; }
        public bool gbDisposalRouteCheck { get; set; }
        public bool gbAllowPercentEstimate { get; set; }
        public bool gbDefaultPromptExactQty { get; set; }
        public bool gbIsTaggingItemsInUnit { get; set; }

        public bool gbComahAllowMix { get; set; }
        /// <summary>
        /// This is a public field, not a property, so reflection or binding that lists only
        /// properties will not see it.
        /// </summary>
        public bool gbComahAllowSetNew;

        public double gdSplitQty { get; set; }
        public string gsSplitUOM { get; set; }
        public bool gbPromptForLocation { get; set; }
        public bool gbAllPrintersForSite { get; set; }
        public bool gbOfferRePrint { get; set; }
    }
}
