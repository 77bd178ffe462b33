/*
 * Attaches a UN number, hazard class and packing group to one waste code.
 */
namespace HazMat.DataObjects
{
    public class HZP_Waste_Master_UNNumber : BaseDataObject
    {
        public string HZ_Waste { get; set; }
        public string HZ_UNNumber { get; set; }
        public string HZ_HazardClass { get; set; }
        public string HZ_PackingGroup { get; set; }
    }
}
