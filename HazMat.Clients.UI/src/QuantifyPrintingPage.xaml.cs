/*
 * Printing tab that edits the shared QuantifyViewModel. The label count entry and stepper stay
 * disabled until a printer is picked from QR data or the configured printer is found. The
 * constructor seeds the label count and printer from quantifyWaste settings through
 * ValidateTheParameters.
 */
using System;
using HazMat.Clients.Portable;
using HazMat.DataObjects.HelperObjects;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace HazMat.Clients.UI.Pages.HazMat
{
    public partial class QuantifyPrintingPage : ContentPage
    {
        QuantifyViewModel vm;

        public QuantifyPrintingPage()
        {
            InitializeComponent();
            Icon = Device.OnPlatform("print.png", "", "");
            Padding = new Thickness(Device.OnPlatform(10, 10, 0), 20, Device.OnPlatform(10, 10, 0), 5);
        }

        public QuantifyPrintingPage(ref QuantifyViewModel vm) : this()
        {
            this.vm = vm;
            BindingContext = vm;
            // Both controls stay off until a printer is known.
            eNumberOfUnitLabels.IsEnabled = false;
            sSUStepper.IsEnabled = false;
            ValidateTheParameters();
        }

        public void StorageUnitPrinterChange(Object sender, QRCodeData qrCode)
        {
            // Clearing the printer disables the count controls again.
            if (qrCode == null || qrCode.SelectedItem == null)
            {
                pStorageUnitPrinter.SelectedItem = null;
                sSUStepper.IsEnabled = false;
                eNumberOfUnitLabels.IsEnabled = false;
                return;
            }
            
            pStorageUnitPrinter.SelectedItem = (global::HazMat.DataObjects.HZP_Printers)qrCode.SelectedItem;
            sSUStepper.IsEnabled = true;
            eNumberOfUnitLabels.IsEnabled = true;

        }

        private void OnTextChanged(object sender, EventArgs e)
        {
             var entry = (Entry)sender;
            int i = 0;;
            int.TryParse(entry.Text, out i);

            // Caps the label count at 99. Unparsable text gives 0 and is left as typed.
            if (i > 99 )
            {
                entry.Text = "99";
            }
        }

        /// <summary>
        /// This is async void and the constructor does not await it, so the controls may be enabled
        /// after the page is already built.
        /// </summary>
        async void ValidateTheParameters()
        {
            if (vm.quantifyWaste.giNUMOFLABELS != 0 )
            {
                vm.NumberOfUnitLabels = vm.quantifyWaste.giNUMOFLABELS;
            }

            if (vm.quantifyWaste.gsPRINTER != null)
            {

                // The controls are enabled only when the configured printer name is found.
                if (await vm.setPrinterByString(vm.quantifyWaste.gsPRINTER))
                {
                    if (vm.quantifyWaste.giNUMOFLABELS >= 0)
                    {
                        sSUStepper.IsEnabled = true;
                        eNumberOfUnitLabels.IsEnabled = true;
                    }
                }
            }
        }
    }
}
