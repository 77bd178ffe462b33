/*
 * Lists what a scanned QR code must contain, or NotApplicable.
 */
namespace HazMat.DataObjects.HelperObjects
{
    public enum eQRCodeMustContain
    {
        NotApplicable,
        StorageUnit,
        WasteCode,
        ZoneID_BarcodeID
    }
}
