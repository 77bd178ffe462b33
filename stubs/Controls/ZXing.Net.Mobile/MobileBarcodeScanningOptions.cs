// Plain stand-in for the scanning options of the ZXing.Net.Mobile package (not served by any
// registry), written for this project: kept as set, with no effect, as there is no camera.
namespace ZXing.Mobile
{
    public class MobileBarcodeScanningOptions
    {
        public bool AutoRotate { get; set; }
    }
}
