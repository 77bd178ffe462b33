/*
 * Pairs one waste code with one HZ_ComahCode value per row.
 */
namespace HazMat.DataObjects
{
    public class HZP_Waste_Master_Comah_XRef : BaseDataObject
    {
        public string HZ_Waste { get; set; }
        public string HZ_ComahCode { get; set; }
    }
}
