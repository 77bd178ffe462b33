/*
 * Carries, in one object, the inputs for making a new unit: waste, unit and unit type, zones,
 * container type, unit of measure, project, quantity and references, printers and label counts,
 * and a set of gs/gb/gi-prefixed settings. Unlike the record types it has no base class. It holds
 * state only, and no member computes or validates anything, so whoever fills it must supply every
 * value a later step reads.
 */
using static HazMat.DataObjects.HelperObjects.Enums;
using System;

namespace HazMat.DataObjects
{
    public class NewUnitObject
    {
        // Waste Details
        public HZP_Waste_Master wasteCode { get; set; }
        public string storageUnit { get; set; }
        public HZP_Storage_Units storageUnitObject { get; set; }
        public HZP_Storage_Unit_Types storageUnitType { get; set; }
        /// <summary>
        /// A DateTime that is not nullable, so an unset compliance date is DateTime.MinValue rather
        /// than null.
        /// </summary>
        public DateTime ComplianceDate { get; set; }
        public HZP_Zone MoveZone { get; set; }
        public HZP_Zone CreationZone { get; set; }
        public HZT_LabSmall_Containers containerType { get; set; }
        public HZT_UOM_Types UOM { get; set; }
        public HZP_Projects Project { get; set; }
        
        /// <summary>
        /// The tare flag and the quantity are separate values, and no tare arithmetic happens in
        /// this class.
        /// </summary>
        public bool IncTare { get; set; }
        public decimal WasteQty { get; set; }
        public string SampleRef { get; set; }
        public string Order { get; set; }
        public string LotNumb { get; set; }

        // Printing
        public HZP_Printers TrackingidPrinter { get; set; }
        /// <summary>
        /// Label and container counts are plain ints that default to 0, with no lower or upper
        /// bound enforced.
        /// </summary>
        public int NumberOfTrackingIDLabels { get; set; }
        public HZP_Printers StorageUnitPrinter { get; set; }
        public int NumberOfContainersToAutogen { get; set; }
        public int NumberOfUnitLabels { get; set; }
        public string GPS { get; set; }



        
        public string gsDefaultSpecificWaste { get; set; }
        public string gsDefaultZone { get; set; }
        public string gsIntOrExtLabelFlag { get; set; }
        public bool gbLabelASpecificWaste { get; set; }
        public string gsLabelFormatName { get; set; }
        /// <summary>
        /// This label count is an Int16, while the printing counts above are ints; both default to
        /// 0.
        /// </summary>
        public Int16 giNoOfLabelsRequired { get; set; }
        public bool gbPAIR { get; set; }
        public string gsPrinterName { get; set; }
        public bool gbUnitAutoCreateFlag { get; set; }
        public string gsUnitType { get; set; }
        public bool gbOfferToReprint { get; set; }
        public bool gbAllowSelectZone { get; set; }
        public bool gbLimitToMixedWaste { get; set; }
        public bool gbAllPrintersForSite { get; set; }
        public bool gbShowWasteCodeB4Desc { get; set; }
        public bool gbLimitToInHouseWaste { get; set; }
        public bool gbTreatAsQuantified { get; set; }
        public bool gbAllowResetExistingUnit { get; set; }
        public bool gbPromptProceedIfDirty { get; set; }
        public bool PARAM_PromptNumberOfUnitsWhenAutoGen { get; set; }
    }

}
