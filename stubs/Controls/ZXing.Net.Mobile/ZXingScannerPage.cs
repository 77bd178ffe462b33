// Plain stand-in for the ZXing.Net.Mobile.Forms package's scanner page (not served by any
// registry), written for this project: there is no camera, so the user types the code instead. The
// page shows an Entry; on Completed it raises OnScanResult with a ZXing.Result (from the served
// ZXing.Net package) built from the typed text as a QR code.
using System;
using System.Text;
using Xamarin.Forms;
using ZXing.Mobile;

namespace ZXing.Net.Mobile.Forms
{
    public class ZXingScannerPage : ContentPage
    {
        public delegate void ScanResultDelegate(Result result);

        readonly Label topText = new Label();
        readonly Label bottomText = new Label();
        readonly Entry codeEntry = new Entry { Placeholder = "Code" };

        /// <summary>
        /// The options are taken as the callers pass them and have no effect here; a custom
        /// overlay is shown under the code box.
        /// </summary>
        public ZXingScannerPage(MobileBarcodeScanningOptions options = null, View customOverlay = null)
        {
            codeEntry.Completed += (s, e) => Scan(codeEntry.Text);
            var layout = new StackLayout();
            layout.Children.Add(topText);
            layout.Children.Add(codeEntry);
            layout.Children.Add(bottomText);
            if (customOverlay != null)
                layout.Children.Add(customOverlay);
            Content = layout;
        }

        /// <summary>Raised on the caller's thread for each code typed while IsScanning.</summary>
        public event ScanResultDelegate OnScanResult;

        /// <summary>True from the start; once set false, typed codes are no longer reported.</summary>
        public bool IsScanning { get; set; } = true;

        /// <summary>Shown above the code box.</summary>
        public string DefaultOverlayTopText
        {
            get { return topText.Text; }
            set { topText.Text = value; }
        }

        /// <summary>Shown below the code box.</summary>
        public string DefaultOverlayBottomText
        {
            get { return bottomText.Text; }
            set { bottomText.Text = value; }
        }

        /// <summary>
        /// A code read (a text screen may call this directly, as the code box's Completed does):
        /// while IsScanning and the code is not blank, OnScanResult is raised with a QR code
        /// result of that text.
        /// </summary>
        public void Scan(string code)
        {
            if (!IsScanning || string.IsNullOrWhiteSpace(code))
                return;
            var result = new Result(code, Encoding.UTF8.GetBytes(code), Array.Empty<ResultPoint>(), BarcodeFormat.QR_CODE);
            OnScanResult?.Invoke(result);
        }
    }
}
