/*
 * Carries the state of one quantify operation: the unit and its objects, quantities, label count
 * and printer, unit of measure, zone and unit type, a weight type, an optional compliance date and
 * an enum quantified status. It also holds gs/gb/gi-prefixed settings and one PARAM flag. It holds
 * values only, and nothing here validates or converts them.
 */
using System;
using static HazMat.DataObjects.HelperObjects.Enums;

namespace HazMat.DataObjects
{
    public class QuantifyObject
    {
        public string Unit { get; set; }
        public HZP_Storage_Units StorageUnitObject { get; set; }
        /// <summary>
        /// Qty and QtyToTransact are doubles, not the decimals used on the storage records, so
        /// values copied between the two can pick up binary rounding.
        /// </summary>
        public double Qty { get; set; }
        public double QtyToTransact { get; set; }
        public int NumOfLabeles { get; set; }
        public HZP_Printers StorageUnitPrinter { get; set; }
        public HZT_UOM_Types UOM { get; set; }
        public bool IncTare { get; set; }
        public HZP_Zone zoneObject { get; set; }
        public HZP_Zone_Types zoneTypeObject { get; set; }
        public HZP_Storage_Unit_Types unitTypeObject { get; set; }

        public int WeightType { get; set; }
        /// <summary>
        /// Nullable here, unlike NewUnitObject.ComplianceDate, so "no date" stays distinct from
        /// DateTime.MinValue.
        /// </summary>
        public DateTime? ComplianceDate { get; set; }

        public eUnitWasteQuantifiedStatus QuantifiedStatusOfWasteInUnit { get; set; }

        public bool gbPROMPTFORWASTEDATE { get; set; }
        public string gsDEFAULTUOM { get; set; }
        public string gsEXTERNALLABEL { get; set; }
        public string gsLABELFORMAT { get; set; }
        public int giNUMOFLABELS { get; set; }
        public string gsPRINTER { get; set; }
        public bool gbPRINTERMAYNOTCHANGE { get; set; }
        public string gsSCALES { get; set; }
        public bool gbSCALESMAYNOTCHANGE { get; set; }
        public bool gbTAREINCLUDED { get; set; }
        public bool gbUOMMAYNOTCHANGE { get; set; }
        public bool gbOFFERTOREPRINT { get; set; }
        public bool gbDISPOSALROUTECHECK { get; set; }
        public bool gbHIDESCALESBUTTON { get; set; }
        public bool gbALLOWPERCENTESTIMATE { get; set; }
        public bool gbDEFPROMPTEXACTQTY { get; set; }
        public bool gbWarnIfQuantified { get; set; }
        public bool gbAllPrintersForSite { get; set; }
        public bool PARAM_ApportionWeightEqually { get; set; }

    }
}
