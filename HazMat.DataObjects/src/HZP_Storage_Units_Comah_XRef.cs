/*
 * Pairs one storage unit code with one HZ_ComahCode value per row.
 */
namespace HazMat.DataObjects
{
    public class HZP_Storage_Units_Comah_XRef : BaseDataObject
    {
        public string HZ_Unit { get; set; }
        public string HZ_ComahCode { get; set; }
    }
}
