/*
 * Holds one waste-code row. Its key is a non-nullable short, so it reads 0 when unset, while
 * HZ_DefaultSeq is a nullable int.
 */
namespace HazMat.DataObjects
{
    public class HZT_USEPA_Waste_Codes:BaseDataObject
    {
        public short HZ_WasteCodeKey { get; set; } 

        public string HZ_StateorListType { get; set; }

        public string HZ_WasteCode { get; set; }

        public string HZ_WasteCodeDescription { get; set; }

        public string HZ_FullCodeDescription { get; set; }

        public string HZ_CAS { get; set; } 

        public int? HZ_DefaultSeq { get; set; } 

    }
}
