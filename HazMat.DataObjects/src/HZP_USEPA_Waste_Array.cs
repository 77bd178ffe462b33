/*
 * Holds one waste code entry for a waste, identified by a 16-bit code key and an integer sequence,
 * with waste water, subcategory, LDR certification and applicability strings.
 */
using System;

namespace HazMat.DataObjects
{
    public class HZP_USEPA_Waste_Array : BaseDataObject
    {
        public string HZ_InstallationCode { get; set; }
        public string HZ_Waste { get; set; }
        public Int16 HZ_WasteCodeKey { get; set; }
        public int HZ_Seq { get; set; }
        public string HZ_WasteWater { get; set; }
        public string HZ_WasteCodeSubCategory { get; set; }
        public string HZ_LDRCertification { get; set; }
        public string HZ_Applicable { get; set; }
    }
}
