/*
 * Printing tab of the receive flow, bound to a ReceiveViewModel that it shares by reference. The
 * label-count stepper and entry stay disabled until StorageUnitPrinterChange receives a chosen
 * printer. ValidateTheParameters hides the printer controls when no labels are required and
 * presets the printer and label count from the received unit.
 */
using System;

using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace HazMat.Clients.UI.Pages.HazMat
{
    public partial class ReceivePrintingPage : ContentPage
    {
        Portable.ReceiveViewModel vm;

        public ReceivePrintingPage()
        {
            InitializeComponent();

            // Device.OnPlatform order is iOS, Android, Windows, so only iOS gets the tab icon.
            // Left and right padding is 10 except on Windows.
            Icon = (FileImageSource)Device.OnPlatform("print.png", "", "");
            Padding = new Thickness(Device.OnPlatform(10, 10, 0), 20, Device.OnPlatform(10, 10, 0), 5);

        }

        public ReceivePrintingPage(ref Portable.ReceiveViewModel vm) : this()
        {
            this.vm = vm;
            BindingContext = vm;

            sSUStepper.IsEnabled = false;
            eNumberOfUnitLabels.IsEnabled = false;

            ValidateTheParameters();
        }

        /// <summary>
        /// A null QR result or selection clears the printer and disables the count controls again.
        /// </summary>
        public void StorageUnitPrinterChange(object sender, DataObjects.HelperObjects.QRCodeData qrCode)
        {
            if (qrCode == null || qrCode.SelectedItem == null)
            {
                pStorageUnitPrinter.SelectedItem = null;
                sSUStepper.IsEnabled = false;
                eNumberOfUnitLabels.IsEnabled = false;
                return;
            }

            pStorageUnitPrinter.SelectedItem = (DataObjects.HZP_Printers)qrCode.SelectedItem;

            sSUStepper.IsEnabled = true;
            eNumberOfUnitLabels.IsEnabled = true;
        }

        void OnTextChanged(object sender, EventArgs e)
        {
            var entry = (Entry)sender;

            int qty = 0;
            int.TryParse(entry.Text, out qty);

            // Caps the entry at 99. Text that doesn't parse becomes 0 and is left as typed.
            if (qty > 99)
            {
                entry.Text = "99";
            }
        }

        async void ValidateTheParameters()
        {
            if (vm.receiveUnit.giNoOfLabelsRequired == 0)
            {
                lblStorageUnitPrinter.IsVisible = false;
                pStorageUnitPrinter.IsVisible = false;
                lblStorageLabelBtn.IsVisible = false;
                gStorageLabelBtn.IsVisible = false;
            }

            // A missing printer name or the "NOLABEL" value skips the printer lookup.
            if (vm.receiveUnit.gsPrinterName != null && vm.receiveUnit.gsPrinterName != "NOLABEL")
            {
                await vm.setStorageUnitPrinterByString(vm.receiveUnit.gsPrinterName);
            }

            // A zero requirement leaves NumberOfUnitLabels at whatever the view model already
            // holds.
            if (vm.receiveUnit.giNoOfLabelsRequired != 0)
            {
                vm.NumberOfUnitLabels = (int)vm.receiveUnit.giNoOfLabelsRequired;
            }
        }

    }
}
