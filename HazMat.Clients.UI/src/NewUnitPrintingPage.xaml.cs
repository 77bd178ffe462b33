/*
 * Collects label-printing settings for a new unit on a Xamarin.Forms page bound to a shared
 * NewUnitViewModel. Once a view model is supplied, the label-count stepper and entry start
 * disabled and ValidateTheParameters runs. It hides the printer controls when no labels are
 * required, preselects the stored printer unless it is null or "NOLABEL", and copies the required
 * label count into the view model. StorageUnitPrinterChange later unlocks or relocks the count
 * controls as a scanned printer arrives or clears.
 */
using System;
using HazMat.DataObjects;
using HazMat.DataStore.Abstractions;
using Xamarin.Forms;
using HazMat.Clients.Portable;
using HazMat.DataObjects.HelperObjects;
using ZXing.Net.Mobile.Forms;

namespace HazMat.Clients.UI.Pages.HazMat
{
    public partial class NewUnitPrintingPage : ContentPage
    {
        #region Variables
        NewUnitViewModel vm;
        #endregion

        #region constructors
        public NewUnitPrintingPage()
        {
            InitializeComponent();
            // Only iOS gets the print icon; Android and Windows get empty file names.
            Icon = (FileImageSource)Device.OnPlatform("print.png", "", "");
            // Horizontal padding is 10 on iOS and Android and 0 on Windows.
            Padding = new Thickness(Device.OnPlatform(10, 10, 0), 20, Device.OnPlatform(10, 10, 0), 5);
        }

        public NewUnitPrintingPage(ref NewUnitViewModel vm)
            : this()
        {
            this.vm = vm;
            BindingContext = vm;

            sSUStepper.IsEnabled = false; ;
            eNumberOfUnitLabels.IsEnabled = false;

            // ValidateTheParameters is async void, so the constructor returns before the printer
            // lookup finishes.
            ValidateTheParameters();
        }
        #endregion

        #region Printer Bar Code Reader events
        public void StorageUnitPrinterChange(object sender, QRCodeData qrCode)
        {
            // A missing scan or selection clears the picker and locks the count controls again.
            if (qrCode is null || qrCode.SelectedItem is null)
            {
                pStorageUnitPrinter.SelectedItem = null;
                sSUStepper.IsEnabled = false; ;
                eNumberOfUnitLabels.IsEnabled = false;
                return;
            }

            pStorageUnitPrinter.SelectedItem = (HZP_Printers)qrCode.SelectedItem;

            sSUStepper.IsEnabled = true;
            eNumberOfUnitLabels.IsEnabled = true;

        }
        #endregion


        #region Ui Events
        private void OnTextChanged(object sender, EventArgs e)
        {
            Entry e1 = (Entry)sender;
            int TempNumber = 0;
            // Unparseable text leaves TempNumber at 0 and is kept; only values over 99 change, so
            // "150" becomes "99".
            int.TryParse(e1.Text, out TempNumber);
            if (TempNumber > 99)
            {
                e1.Text = "99";
            }
        }
        #endregion

        #region Functions
        async void ValidateTheParameters()
        {
            if (vm.newUnit.giNoOfLabelsRequired == 0)
            {
                lblStorageUnitPrinter.IsVisible = false;
                pStorageUnitPrinter.IsVisible = false;

                lblStorageLabelBtn.IsVisible = false;
                gStorageLabelBtn.IsVisible = false;
            }

            if (!(vm.newUnit.gsPrinterName is null) && vm.newUnit.gsPrinterName != "NOLABEL")
                await vm.setStorageUnitPrinterByString(vm.newUnit.gsPrinterName);

            // A zero count is skipped, leaving the view model's own NumberOfUnitLabels untouched.
            if (vm.newUnit.giNoOfLabelsRequired != 0)
                vm.NumberOfUnitLabels = (int)vm.newUnit.giNoOfLabelsRequired;
        }
        #endregion
    }
}
