/*
 * Code-behind for the printing tab of the combine workflow, bound to the shared CombineViewModel.
 * The label-count entry and stepper start disabled and are enabled only when a scanned QR code
 * picks a printer. A null or empty scan clears the printer and disables them again. The entry is
 * capped at 99, and the constructor fills in the combine object's default label count and printer.
 */
using System;
using Xamarin.Forms;
using ZXing.Net.Mobile.Forms;
using HazMat.DataObjects;
using HazMat.DataObjects.HelperObjects;
using HazMat.Clients.Portable;
using Syncfusion.SfAutoComplete.XForms;

namespace HazMat.Clients.UI.Pages.HazMat
{
    public partial class CombinePrintingPage : ContentPage
    {
        CombineViewModel vm;

        public CombinePrintingPage()
        {
            // Required for xaml load
            InitializeComponent();

            // Device.OnPlatform takes iOS, Android, then Windows Phone values, so only iOS gets a
            // tab icon.
            Icon = Device.OnPlatform<string>("print.png", "", "");

            // Left and right padding is 10 on iOS and Android and 0 on the third platform; top is
            // 20 and bottom 5.
            Padding = new Thickness(Device.OnPlatform<int>(10, 10, 0), 20, Device.OnPlatform<int>(10, 10, 0), 5);
        }

        public CombinePrintingPage(ref CombineViewModel vm) : this()
        {
            this.vm = vm;
            BindingContext = vm;

            eNumberOfUnitLabels.IsEnabled = false;
            sSUStepper.IsEnabled = false;

            ValidateTheParameters();
        }

        //BindablePickerWithScan Pickers In User Scans
        public void StorageUnitPrinterChange(object sender, QRCodeData qrCode)
        {
            //From QR Code Scanner:
            if (qrCode != null && qrCode.SelectedItem != null)
            {
                pStorageUnitPrinter.SelectedItem = (HZP_Printers)qrCode.SelectedItem;

                sSUStepper.IsEnabled = true;
                eNumberOfUnitLabels.IsEnabled = true;
            }
            else
            {
                pStorageUnitPrinter.SelectedItem = null;
                sSUStepper.IsEnabled = false;
                eNumberOfUnitLabels.IsEnabled = false;
            }
        }

        void OnTextChanged(object sender, EventArgs e)
        {
            var entry = (Entry)sender;
            int val = 0;
            // Text that is not a number parses to 0 and is left as typed; "150" is replaced with
            // "99".
            int.TryParse(entry.Text, out val);

            if (val > 99)
            {
                entry.Text = "99";
            }
        }

        private async void ValidateTheParameters()
        {
            //Validate The QTY
            if (vm.combineObject.giNumLabel != 0)
                vm.StorageUnitQty = vm.combineObject.giNumLabel;

            //Validate that gsPrinter exists in the list of Printers
            if (vm.combineObject.gsPrinter != null)
            {
                // Because this async void method is not awaited by the constructor, the printer is
                // chosen after construction has returned.
                await vm.setPrinterByString(vm.combineObject.gsPrinter);
            }
        }
    }
}
