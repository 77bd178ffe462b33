/*
 * Combines a Syncfusion autocomplete (`input`) with a scan button (`btn`), so an item can be
 * chosen by typing or by reading a barcode. When the field loses focus, typed text is matched
 * against each DataSource item's getValue(). Scanned text goes through the same comparison in
 * ScanPage_OnScanResult. scanSource checks the camera, disables the input and asks for permission,
 * then opens a scanner: a dependency-service scanner on UWP, a pushed ZXingScannerPage elsewhere.
 * The shared ResultFound flag is reset before each scan so that only the first result is handled,
 * and a ScanCallback subscriber takes over result handling entirely.
 */
using System;
using System.Collections;
using System.Collections.Generic;

using HazMat.Clients.Portable;

using HazMat.DataObjects.HelperObjects;

using Plugin.Media;
using Plugin.Permissions;
using Plugin.Permissions.Abstractions;

using HazMat.Utils.Helpers;

using Xamarin.Forms;

using ZXing.Mobile;
using ZXing.Net.Mobile.Forms;

using Syncfusion.SfAutoComplete.XForms;

namespace HazMat.Clients.UI
{
	public partial class AutoSuggestWithScan : ContentView
	{
        public static readonly BindableProperty IconProperty = BindableProperty.Create(nameof(Icon), typeof(string), typeof(string), "", BindingMode.OneWay);
        public static readonly BindableProperty SelectedItemProperty = BindableProperty.Create(nameof(SelectedItem), typeof(object), typeof(object), default(object), BindingMode.OneWay);
        public static readonly BindableProperty SelectedIndexProperty= BindableProperty.Create(nameof(SelectedIndex), typeof(int), typeof(int), -1, BindingMode.OneWay);
        /// <summary>
        /// ScanPage_OnScanResult uses this text as a format pattern, with the scanned text as
        /// argument {0}.
        /// </summary>
        public static readonly BindableProperty AlertTextProperty = BindableProperty.Create(nameof(AlertText), typeof(string), typeof(string), Localize.GetString("No_item_found_for_ID_X", ""), BindingMode.OneWay);
        public static readonly BindableProperty ItemsSourceProperty = BindableProperty.Create(nameof(ItemsSource), typeof(IEnumerable), typeof(IEnumerable), default(IEnumerable), BindingMode.OneWay);
        public static readonly BindableProperty ScanTypeProperty = BindableProperty.Create(nameof(ScanType), typeof(string), typeof(string), "", BindingMode.OneWay);
        public static readonly BindableProperty HideButtonProperty = BindableProperty.Create(nameof(HideButton), typeof(bool), typeof(bool), true, BindingMode.OneWay);
        public static readonly BindableProperty DisplayStyleProperty = BindableProperty.Create(nameof(DisplayStyle), typeof(int), typeof(int), 0, BindingMode.OneWay);

        ZXingScannerPage scanPage;
        /// <summary>
        /// Set by the first result of a scan and cleared before the next scan starts; later results
        /// of the same scan are dropped.
        /// </summary>
        bool ResultFound = false;

        public event EventHandler Completed;
        public event EventHandler SelectedIndexChange;
        public event ZXingScannerPage.ScanResultDelegate ScanCallback;

        public int DisplayStyle
        {
            get { return (int)GetValue(DisplayStyleProperty); }
            set { SetValue(DisplayStyleProperty, value); }
        }

        public bool HideButton
        {
            get
            {
                // Without a camera the getter returns false, whatever value was set.
                if (Globals.HasCamera)
                    return (bool)GetValue(HideButtonProperty);
                else
                    return Globals.HasCamera;
            }
            set
            {
                SetValue(HideButtonProperty, value);
            }
        }

        public string AlertText
        {
            get { return (string)GetValue(AlertTextProperty); }
            set { SetValue(AlertTextProperty, value); }
        }
        public string Icon
        {
            get { return (string)GetValue(IconProperty); }
            set { SetValue(IconProperty, value); }
        }
        public IEnumerable ItemsSource
        {
            get { return (IEnumerable)GetValue(ItemsSourceProperty); }
            set { SetValue(ItemsSourceProperty, value); }
        }
        public object SelectedItem
        {
            get { return (object)GetValue(SelectedItemProperty); }
            set { SetValue(SelectedItemProperty, value); }
        }

        public int SelectedIndex
        {
            get { return (int)GetValue(SelectedIndexProperty); }
            set { SetValue(SelectedIndexProperty, value); }
        }

        public string ScanType
        {
            get { return (string)GetValue(ScanTypeProperty); }
            set { SetValue(ScanTypeProperty, value); }
        }

        public AutoSuggestWithScan()
        {
            InitializeComponent();

            input.BindingContext = this;
            btn.BindingContext = this;

            // The display path is chosen once here, and later changes to DisplayStyle do not
            // update it.
            if (this.DisplayStyle == 0)
                input.DisplayMemberPath = "ValueDescription";
            else
                input.DisplayMemberPath = "DescriptionValue";
        }

        /// <summary>
        /// Raises SelectedIndexChange directly when the autocomplete already has a selection.
        /// Otherwise it looks for an item whose getValue() equals the typed text exactly. The loop
        /// does not break, so the last match wins. Items without a string getValue() throw and are
        /// skipped by the empty catch. With no match, no event is raised.
        /// </summary>
        void triggerSelectedIndexChange(object s, EventArgs e)
        {
            if (input.SelectedItem != null)
            {
                if (SelectedIndexChange != null)
                    SelectedIndexChange(s, e);
            }
            else
            {
                object item = null;

                foreach (dynamic i in input.DataSource)
                {
                   try {
                        if ((string)i.getValue() == input.Text)
                            item = i;
                    }
                    catch { }
                }

                if (item != null)
                {
                    input.Text = "";
                    input.SelectedItem = item;
                    input.IsDropDownOpen = false;

                    if (SelectedIndexChange != null)
                        SelectedIndexChange(s, e);
                }
            }
        }

        async void scanSource(object s, EventArgs e)
        {
            // Throws InvalidCastException if the sender is not an Image.
            Image button = (Image)s;

            await CrossMedia.Current.Initialize();

            // Without a camera, an error is sent through MessagingCenter and the input stays
            // enabled.
            if (!CrossMedia.Current.IsCameraAvailable || !CrossMedia.Current.IsTakePhotoSupported)
            {
                MessagingCenter.Send(Globals.App, "ERROR", "No camera available.");
                return;
            }

            // A disabled input marks a scan in progress, so a second tap during a scan returns
            // here.
            if (!input.IsEnabled)
                return;

            input.IsEnabled = false;

            // Asks for camera access only when it is not already granted.
            if (await CrossPermissions.Current.CheckPermissionStatusAsync(Permission.Camera) != PermissionStatus.Granted)
            {
                await CrossPermissions.Current.RequestPermissionsAsync(Permission.Camera);
            }

            // Both launchers are async void and are not awaited, so scanSource returns as soon as
            // they start.
            if (Device.RuntimePlatform == "UWP")
            {
                LaunchWinScannerAsync();
            }
            else
            {
                LaunchScannerAsync();
            }
        }



        /// <summary>
        /// Awaits the platform IScanner, re-enables the input, then passes the result through the
        /// same handler the ZXing page uses.
        /// </summary>
        private async void LaunchWinScannerAsync()
        {
            ResultFound = false;
            var result = await DependencyService.Get<IScanner>().BarcodeScan();
            input.IsEnabled = true;
            ScanPage_OnScanResult(result);
        }

        private async void LaunchScannerAsync()
        {
            scanPage = new ZXingScannerPage(new MobileBarcodeScanningOptions { AutoRotate = false })
            {
                DefaultOverlayTopText = Localize.GetString("Align_the_barcode_within_the_frame", ""),
                DefaultOverlayBottomText = string.Empty
            };
            scanPage.OnScanResult += ScanPage_OnScanResult;

            scanPage.Title = Localize.GetString("Scan_Code", "");
            var cancel = new ToolbarItem
            {
                Text = Localize.GetString("Cancel", ""),
                Command = new Command(async () =>
                {
                    // Cancel stops scanning and pops the page without calling the result handler,
                    // so Completed is not raised.
                    scanPage.IsScanning = false;
                    await this.Navigation.PopAsync();
                })
            };
            cancel.Icon = (FileImageSource)"toolbar_close.png";
            scanPage.ToolbarItems.Add(cancel);


            // Reset before the push so that the first result of this scan is accepted.
            ResultFound = false;


            await this.Navigation.PushAsync(scanPage);

            // Runs once the push completes, so the input is enabled again while the scanner page
            // is still showing.
            input.IsEnabled = true;
        }

        /// <summary>
        /// The ZXing page can report several results in a row, and the flag keeps all but the first
        /// from being handled. When ScanCallback has a subscriber, it receives the raw result, and
        /// matching, popping and Completed are all skipped.
        /// </summary>
        void ScanPage_OnScanResult(ZXing.Result result)
        {
            if (ResultFound) return;
            ResultFound = true;
            if (scanPage != null)
                scanPage.IsScanning = false;

            if (this.ScanCallback != null)
            {
                ScanCallback(result);
                return;
            }

            object item = null;

            // Same exact-text match as triggerSelectedIndexChange, run against the scanned text.
            foreach (dynamic i in input.DataSource)
            {
                try {
                    if ((string)i.getValue() == result.Text)
                        item = i;
                }
                catch { }
            }

            // Navigation, the alert and the selection run on the main thread.
            Device.BeginInvokeOnMainThread(async () =>
            {
                await this.Navigation.PopAsync();

                if (item == null)
                {
                    // For example, with AlertText "No item for {0}" and a scanned "ABC", the alert
                    // reads "No item for ABC".
                    await Application.Current.MainPage.DisplayAlert("", String.Format(String.Format("{0}", AlertText), result.Text), "OK");
                }
                else
                {
                    input.SelectedItem = item;
                }

                // Raised whether or not a match was found, with input as the sender and null
                // arguments.
                if (this.Completed != null)
                {
                    var args = new CustomArgs();
                    args.result = result.Text;
                    Completed(input, null);
                }
            });
        }

        /// <summary>
        /// Leaving the field runs the typed-text match.
        /// </summary>
        private void input_Unfocused(object sender, EventArgs e)
        {
            triggerSelectedIndexChange(sender, e);
        }

        private void input_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {

        }
    }
}
