/*
 * Holds the state of a combine step as one mutable object passed between callers: the source zone,
 * batch and unit, the destination unit and printer, the list of source units to merge, and the
 * flag settings that switch checks on or off. FromUnit and ToUnit read the unit code from the
 * selected source and destination objects. They return an empty string while either object is
 * unset, so callers can bind or compare them without a null check.
 */
using System.Collections.Generic;

namespace HazMat.DataObjects
{
    public class CombineObject : BaseDataObject
    {
        public HZP_Zone FromZoneObject { get; set; }
        public HZP_Batch_Info FromBatchObject { get; set; }
        public Storage_Xref_Waste FromStorageUnit { get; set; }
        /// <summary>
        /// If FromStorageUnit is null this gives ""; otherwise it gives FromStorageUnit.HZ_Unit. It
        /// is recomputed on every read, so it follows later changes to FromStorageUnit.
        /// </summary>
        public string FromUnit { get { return FromStorageUnit == null ? "" : FromStorageUnit.HZ_Unit; } }
        public HZP_Storage_Units ToStorageUnit { get; set; }
        public string ToUnit { get { return ToStorageUnit == null ? "" : ToStorageUnit.HZ_Unit; } }
        public HZP_Printers StorageUnitPrinter { get; set; }
        public int StorageUnitQty { get; set; }
        public string GPS { get; set; }

        public List<Storage_Xref_Waste> SourceUnitsToCombine { get; set; }
        public HZP_Zone ZoneToMoveEmptySourceUnitsToAfterCombine { get; set; }
        public string gsFromStorageUnit { get; set; }
        public string gsToStorageUnit { get; set; }
        public string gsPrinter { get; set; }
        public int giNumLabel { get; set; }
        public string gsLabelFormat { get; set; }
        public string gsLabelType { get; set; }
        public bool gbDispostalRouteCheck { get; set; }
        public bool gbWasteCompatibility { get; set; }
        public bool gbWeightLimitCheck { get; set; }
        public bool gbAllPrintersForSite { get; set; }
        public bool gbAllowMixHazAndNonHaz { get; set; }
        public bool gbComahAllowMix { get; set; }
        public bool bWarnIfFromUnitNotInUserZone { get; set; }
        public bool bWarnIfToUnitNotInUserZone { get; set; }
        public string PARAM_ZoneToMoveEmptySourceUnitsToAfterCombine { get; set; }
    }
}
