/*
 * Pairs one tracking ID with one HZ_ComahCode value per row.
 */
namespace HazMat.DataObjects
{
    public class HZP_TrackingID_Comah_XRef : BaseDataObject
    {
        public string HZ_TrackingID { get; set; }
        public string HZ_ComahCode { get; set; }
    }
}
