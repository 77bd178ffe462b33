/*
 * Links a unit type and waste pair to a weight and its unit of measure; the weight is a
 * non-nullable decimal, so an unset value reads as 0.
 */
namespace HazMat.DataObjects
{
    public class HZP_XRef_Unit_Types_Weight : BaseDataObject
    {
        public string HZ_InstallationCode { get; set; }
        public string HZ_UnitType { get; set; }
        public string HZ_Waste { get; set; }
        public decimal HZ_Weight { get; set; }
        public string HZ_UOM { get; set; }
    }
}
