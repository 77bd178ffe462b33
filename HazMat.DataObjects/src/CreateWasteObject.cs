/*
 * Gathers everything a waste-creation step needs into one mutable object. That covers the chosen
 * records (waste code, storage unit and its type, zones, container type, unit of measure, project,
 * printers), the quantity and reference texts entered, and a large set of flag and string
 * settings. It has no behaviour of its own: callers fill the properties and read them back.
 * Nothing here makes related values agree, such as storageUnit against storageUnitObject or
 * NumberOfUnitLabels against giParamNumOfUnitLabels.
 */
using System;

namespace HazMat.DataObjects
{
    public class CreateWasteObject
    {
        public HZP_Waste_Master wasteCode { get; set; }
        public string storageUnit { get; set; }
        public HZP_Storage_Units storageUnitObject { get; set; }
        public HZP_Storage_Unit_Types storageUnitType { get; set; }
        /// <summary>
        /// Nullable, so null marks that no compliance date has been set, as distinct from any real
        /// date.
        /// </summary>
        public DateTime? ComplianceDate { get; set; }
        public HZP_Zone MoveZone { get; set; }
        public HZP_Zone CreationZone { get; set; }
        public HZT_LabSmall_Containers containerType { get; set; }
        public HZT_UOM_Types UOM { get; set; }
        public HZP_Projects Project { get; set; }
        /// <summary>
        /// IncTare and QtyToTransact hold the entered values. The settings below, such as
        /// gbTareIncluded and gdecWasteQuantity, are separate properties, and this class does not
        /// keep them in step with these.
        /// </summary>
        public bool IncTare { get; set; }
        public decimal QtyToTransact { get; set; }
        public string SampleRef { get; set; }
        public string Order { get; set; }
        public string LotNumb { get; set; }
        public HZP_Printers TrackingidPrinter { get; set; }
        public int NumberOfTrackingIDLabels { get; set; }
        public HZP_Printers StorageUnitPrinter { get; set; }
        public int NumberOfUnitLabels { get; set; }
        public string GPS { get; set; }
        public string UserComment { get; set; }


        /// <summary>
        /// From here on are the settings. Until a caller assigns them, booleans read false, strings
        /// and object references null, and shorts and decimals zero, so an unset flag reads as
        /// switched off.
        /// </summary>
        public bool gbParamFLAGAutoCreateStorageUnit { get; set; }
        public bool gbParamFLAGHideScales { get; set; }
        public bool gbParamInspection { get; set; }
        public string gsParamLabelFormatName { get; set; }
        public string gsParamFLAGInternalExternalLabel { get; set; }
        public bool gbParamIsLabSmall { get; set; }
        public string gsLotNo { get; set; }
        public string gsManuOrderNo { get; set; }
        /// <summary>
        /// This is a short, unlike NumberOfUnitLabels which is an int. Any conversion between the
        /// two is left to the caller, and counts above 32767 do not fit here.
        /// </summary>
        public short giParamNumOfUnitLabels { get; set; }
        public string gsPrinterToUse { get; set; }
        public bool gbPrintMayNotChange { get; set; }
        public string gsProductCode { get; set; }
        public string gsProjectRef { get; set; }
        public bool gbPromtLot { get; set; }
        public bool gbPromtManuOrder { get; set; }
        public bool gbPromtProjRef { get; set; }
        public bool gbPromtSampRef { get; set; }
        public bool gbPromtWasteCode { get; set; }
        public string gsSampleRef { get; set; }
        public string gsSite { get; set; }
        public string gsStorageLocation { get; set; }
        public string gsStorageUnit { get; set; }
        public string gsStorageUnitType { get; set; }
        public bool gbUseScales { get; set; }
        public string gsWasteCode { get; set; }
        public decimal gdecWasteQuantity { get; set; }
        public bool gbWasteQtyMayNotChange { get; set; }
        public string gsWasteUOM { get; set; }
        public bool gbWasteUOMMayNotChange { get; set; }
        public string gsWasteZone { get; set; }
        public bool gbConfirmUnitType { get; set; }
        public bool gbParamPromptForWasteDate { get; set; }
        public bool gbParamOfferToReprint { get; set; }
        public string gsParamMOVE_TO_ZONE { get; set; }
        public string gsTO_ZONE_TERM { get; set; }
        public bool gbSetWasteDateRecived { get; set; }
        public bool gbAllPrintersForSite { get; set; }
        public bool gbPARAMPerformWasteSpecificCompatibilityCheck { get; set; }
        public bool gbShowWasteB4Desc { get; set; }
        public bool gbLimitToInHouseWaste { get; set; }
        public bool gbLimitToMixedWaste { get; set; }
        public bool gbTareIncluded { get; set; }
        public bool gbAllowSelectLastWaste { get; set; }
        public bool gbWasteDateIfNotAccumu { get; set; }
        public bool gbPromptZoneCreated { get; set; }
        public bool gbPARAMPromptToProceedIfUnitIsEmptyDirtyAndRequiresCleaning { get; set; }
        public bool gbPARAMPromptForTheContainerTypeOfTheTrackedItem { get; set; }
        public bool gbContTypeTrckdItemREQ { get; set; }
        public short giParamNumTrckdItemLabels { get; set; }
        public string gsPrinter_TrackedItem { get; set; }
        public bool gbMultipleUnits { get; set; }
        public bool gbCalledFrom_ActivatePrePrintedLabels_Applet { get; set; }
        public bool gbIsComplianceZone { get; set; }
        public bool gbParamSetSampleNoForTrackedItem { get; set; }
        public string gsParamPreAssignedTrackingid { get; set; }
        public bool gbPARAM_AllowAnyUnitID { get; set; }

        /// <summary>
        /// The property initializer sets this to ContainsNoTrackedItem, so a new object reports
        /// that state until a caller changes it.
        /// </summary>
        public HazMat.DataObjects.HelperObjects.Enums.eUnitWasteQuantifiedStatus QuantifiedStatusOfWasteInUnit { get; set; } = HazMat.DataObjects.HelperObjects.Enums.eUnitWasteQuantifiedStatus.ContainsNoTrackedItem;
        public bool PARAM_AllowReceiveBackShippedContainer { get; set; }
        public bool PARAM_PromptToCleanIfUnitIsEmptyDirtyAndRequiresCleaning { get; set; }

    }
}
