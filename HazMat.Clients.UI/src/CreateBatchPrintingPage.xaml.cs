/*
 * Printing tab that shares the batch view model and fills its printer list on construction. It
 * enables the label stepper and the count entry only while a printer is selected.
 */
using HazMat.Clients.Portable;
using HazMat.DataObjects;
using HazMat.DataObjects.HelperObjects;
using System;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace HazMat.Clients.UI.Pages.HazMat
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class CreateBatchPrintingPage : ContentPage
    {
        CreateBatchViewModel vm;


        public CreateBatchPrintingPage()
        {
            InitializeComponent();
            Icon = Device.OnPlatform<string>("print.png", "", "");
            Padding = new Thickness(Device.OnPlatform<int>(10, 10, 0), 20, Device.OnPlatform<int>(10, 10, 0), 5);
        }


        public CreateBatchPrintingPage(ref CreateBatchViewModel vm) : this()
        {
            this.vm = vm;
            BindingContext = vm;
            // Both label controls start disabled because no printer is chosen yet;
            // IndexChanged_Printer turns them on.
            sStepper.IsEnabled = false;
            eNumberOfLabels.IsEnabled = false;
            vm.PopulatePrinters();
        }

        public void IndexChanged_Printer(object sender, QRCodeData qrCode)
        {
            // A null result, or one with no selected item, clears the picker and disables the
            // controls. Otherwise the item is cast to HZP_Printers, and that cast throws if the
            // item is another type.
            if (qrCode == null || qrCode.SelectedItem == null)
            {
                pPrinter.SelectedItem = null;
                sStepper.IsEnabled = false;
                eNumberOfLabels.IsEnabled = false;
            }
            else
            {
                pPrinter.SelectedItem = ((HZP_Printers)qrCode.SelectedItem);
                sStepper.IsEnabled = true;
                eNumberOfLabels.IsEnabled = true;
            }
        }

        void TextChanged_eNumberOfLabels(object sender, EventArgs e)
        {
            // cap at 99

            var entry = (Entry)sender;
            int result = 0;
            // Empty or non-numeric text becomes "0", and "120" resets to "99". Smaller values,
            // including negatives, are kept.
            if (!int.TryParse(entry.Text, out result))
            {
                entry.Text = "0";
                return;
            }

            if (result > 99)
            {
                entry.Text = "99";
                return;
            }
        }
    }
}
