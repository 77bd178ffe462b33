using System;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;
using HazMat.DataObjects.HelperObjects;
using HazMat.Clients.Portable;

namespace HazMat.Clients.UI.Pages.HazMat
{
    public partial class CreateWastePrintingPage : ContentPage
    {
        /// <summary>
        /// Held so the parameter checks in ValidateTheParameters can read newWaste and set label
        /// counts and printers on the same view model that is bound.
        /// </summary>
        private CreateWasteViewModel vm;

        public CreateWastePrintingPage ()
        {
            InitializeComponent ();
            // set the icon for ios
            Icon = (FileImageSource)Device.OnPlatform("print.png", "", "");
            // set the padding 10 for ios and android and 0 for windows phone
            Padding = new Thickness(Device.OnPlatform(10, 10, 0), 20, Device.OnPlatform(10, 10, 0), 5);
        }

        /// <summary>
        /// The view model is passed by ref but only the reference is kept, so later reassignment by
        /// the caller does not reach this page.
        /// </summary>
        public CreateWastePrintingPage(ref CreateWasteViewModel vm)
            : this()
        {
            this.vm = vm;
            this.BindingContext = vm;

            // first everything is false
            sSUStepper.IsEnabled = false;
            eNumberOfUnitLabels.IsEnabled = false;

            eTStepper.IsEnabled = false;
            sTStepper.IsEnabled = false;

            // Runs after the steppers and entries are disabled, so a printer preset by a parameter
            // can enable its own controls through the printer change handlers.
            ValidateTheParameters();
        }

        public void StorageUnitPrinterChange(object sender, QRCodeData qrCode)
        {
            // A null selection clears the picker and locks its label count, so no count can be set
            // without a printer.
            if (qrCode == null || qrCode.SelectedItem == null)
            {
                pStorageUnitPrinter.SelectedItem = null;
                sSUStepper.IsEnabled = false;
                eNumberOfUnitLabels.IsEnabled = false;
                return;
            }

            // The cast throws if SelectedItem is not an HZP_Printers.
            pStorageUnitPrinter.SelectedItem = (global::HazMat.DataObjects.HZP_Printers)qrCode.SelectedItem;
            sSUStepper.IsEnabled = true;
            eNumberOfUnitLabels.IsEnabled = true;
        }

        public void TrackingIDPrinterChange(object sender, QRCodeData qrCode)
        {
            if (qrCode == null || qrCode.SelectedItem == null)
            {
                pTrackingidPrinter.SelectedItem = null;
                eTStepper.IsEnabled = false;
                sTStepper.IsEnabled = false;
                return;
            }
            pTrackingidPrinter.SelectedItem = (global::HazMat.DataObjects.HZP_Printers)qrCode.SelectedItem;
            eTStepper.IsEnabled = true;
            sTStepper.IsEnabled = true;
        }

        /// <summary>
        /// Shared by the label count entries; text that is not a number parses to 0 and is left as
        /// typed.
        /// </summary>
        void OnTextChanged(object sender, EventArgs e)
        {
            Entry entry = (Entry)sender;

            //Get number value
            int i = 0;
            int.TryParse(entry.Text, out i); // if the number has characters just assume the value is 0

            // Caps the count at 99, e.g. "150" becomes "99"; setting Text raises this handler
            // again, which then leaves "99" alone.
            if (i > 99)
            {
                entry.Text = "99";
            }
        }

        // apply the waste parameters to the printing options
        private async void ValidateTheParameters()
        {
            // case 1
            // the default number for NumberOfTrackingIDLabels is 1
            // if the parameter value is not 0 then change the number of labels
            if (vm.newWaste.giParamNumTrckdItemLabels != 0)
            {
                vm.NumberOfTrackingIDLabels = (int)vm.newWaste.giParamNumTrckdItemLabels;
            }

            // case 2
            // if the parameter == 0 then hide the tracing id label button
            if (vm.newWaste.giParamNumTrckdItemLabels == 0)
            {
                lblTrackingidPrinter.IsVisible = false;
                pTrackingidPrinter.IsVisible = false;
                lblTrackingLabelBtn.IsVisible = false;
                gTrackingLabelBtn.IsVisible = false;
            }
            // case 3
            // if a tracked item printer is given and it is not NOLABEL
            // then set it as the printer
            if (vm.newWaste.gsPrinter_TrackedItem != null && vm.newWaste.gsPrinter_TrackedItem != "NOLABEL")
            {
                // The printer is set only when the parameter is not NOLABEL, even if the tracked
                // item controls were hidden above.
                await vm.setTrackingidPrinterByString(vm.newWaste.gsPrinter_TrackedItem);
            }

            // case 4
            // if the parameter == 0 then hide the StorageUnit label button
            if (vm.newWaste.giParamNumOfUnitLabels == 0)
            {
                lblStorageUnitPrinter.IsVisible = false;
                pStorageUnitPrinter.IsVisible = false;
                lblStorageLabelBtn.IsVisible = false;
                gStorageLabelBtn.IsVisible = false;
            }

            // case 5
            // if a storage unit printer is given and it is not NOLABEL
            // then set it as the printer
            if (vm.newWaste.gsPrinterToUse != null && vm.newWaste.gsPrinterToUse != "NOLABEL")
            {
                await vm.setStorageUnitPrinterByString(vm.newWaste.gsPrinterToUse);
            }

            // case 6
            // the default number for NumberOfUnitLabels is 1
            // if the parameter value is not 0 then change the number of labels
            if (vm.newWaste.giParamNumOfUnitLabels != 0)
            {
                // A parameter of 0 leaves the default of 1 in place while the storage unit
                // controls are hidden.
                vm.NumberOfUnitLabels = (int)vm.newWaste.giParamNumOfUnitLabels;
            }

            // case 7
            // if gbPrintMayNotChange is set then disable the changing of the printers
            if (vm.newWaste.gbPrintMayNotChange)
            {
                // Only the pickers are disabled; the label counts stay editable.
                pStorageUnitPrinter.IsEnabled = false;
                pTrackingidPrinter.IsEnabled = false;
            }
        }
    }
}
