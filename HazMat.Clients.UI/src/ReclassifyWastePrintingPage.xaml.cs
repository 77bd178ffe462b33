/*
 * Runs the printing step of waste reclassification, bound to the same ReclassifyWasteViewModel
 * instance as the basic page. The label-count stepper and entry stay disabled until
 * StorageUnitPrinterChange receives a printer, and they are disabled again when the selection is
 * cleared. At construction a printer and label count are preselected from reclassifyedUnits
 * settings. Typed label counts above 99 are capped.
 */
using HazMat.Clients.Portable;
using HazMat.DataObjects;
using HazMat.DataObjects.HelperObjects;
using HazMat.Utils;
using System;
using Xamarin.Forms;

namespace HazMat.Clients.UI.Pages.HazMat
{
    public partial class ReclassifyWastePrintingPage : ContentPage
    {
        private ReclassifyWasteViewModel vm;

        public ReclassifyWastePrintingPage()
        {
            InitializeComponent();

            Icon = Device.OnPlatform("print.png", "", "");
            Padding = new Thickness(Device.OnPlatform(10, 10, 0), 20, Device.OnPlatform(10, 10, 0), 5);
        }

        public ReclassifyWastePrintingPage(ref ReclassifyWasteViewModel vm) : this()
        {
            this.vm = vm;
            BindingContext = vm;

            // Label count controls start disabled because no printer is selected yet.
            this.sSUStepper.IsEnabled = false;
            this.eNumberOfUnitLabels.IsEnabled = false;

            ValidateTheParameters();
        }

        public void StorageUnitPrinterChange(object sender, QRCodeData qrCode)
        {
            if (qrCode == null || qrCode.SelectedItem == null)
            {
                this.pStorageUnitPrinter.SelectedItem = null;
                this.sSUStepper.IsEnabled = false;
                this.eNumberOfUnitLabels.IsEnabled = false;
                return;
            }
            // The cast throws InvalidCastException if the selected item is not an HZP_Printers.
            this.pStorageUnitPrinter.SelectedItem = (HZP_Printers)qrCode.SelectedItem;
            this.sSUStepper.IsEnabled = true;
            this.eNumberOfUnitLabels.IsEnabled = true;

        }

        void OnTextChanged(object sender, EventArgs e)
        {
            var entry = (Entry)sender;
            int val = 0;
            // Unparsable text yields 0 and is left unchanged; only values above 99 are rewritten,
            // e.g. "150" becomes "99".
            int.TryParse(entry.Text, out val);
            if(val > 99)
            {
                entry.Text = "99";
            }
        }
        /// <summary>
        /// Being async void, the constructor does not wait for it, so the printer and label count
        /// may apply after the page is shown.
        /// </summary>
        private async void ValidateTheParameters()
        {
            // "NOLABEL" leaves the printer unselected, keeping the label controls disabled.
            if (vm.reclassifyedUnits.gsPrinter != null && vm.reclassifyedUnits.gsPrinter != "NOLABEL")
            {
                await vm.setStorageUnitPrinterByString(vm.reclassifyedUnits.gsPrinter);
            }
            // A null or zero setting keeps the view model's current NumLabels.
            if (vm.reclassifyedUnits.giNumLabels != null && vm.reclassifyedUnits.giNumLabels != 0)
            {
                vm.NumLabels = (int)vm.reclassifyedUnits.giNumLabels;
            }
        }
    }
}
