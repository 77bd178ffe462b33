/*
 * Lets the user reprint labels for one storage unit on a chosen printer. The parameterized
 * constructor creates the view model, starts its load and applies any preset unit, printer and
 * label count from the applet parameters. Scanned or typed storage unit input passes through
 * validateStorageUnit into the view model, and choosing a printer enables the label-count
 * controls. The Done toolbar item runs printLabel, which prints in a loop for as long as the user
 * asks to retry or to print another copy. On Android the soft keyboard pans the page while it is
 * shown and goes back to resizing when it leaves.
 */
using System;
using System.Collections.Generic;

using Xamarin.Forms;
using Syncfusion.SfAutoComplete.XForms;
using MvvmHelpers;

using HazMat.Clients.Portable;
using HazMat.DataObjects;
using HazMat.DataObjects.HelperObjects;


namespace HazMat.Clients.UI.Pages.HazMat
{
    public partial class RePrintLabelPage : ContentPage
    {
        /// <summary>
        /// Set only by the parameterized constructor; printLabel, the handlers and
        /// ValidateTheParameters all read it.
        /// </summary>
        ReprintLabelViewModel vm;
        string msg = "";

        public RePrintLabelPage ()
        {
            InitializeComponent ();

            // The icon file is given only as the third platform argument; the first two platforms
            // get an empty name.
            ToolbarItem tbi = new ToolbarItem()
            {
                Text = Localize.GetString("LABEL_Done"),
                Icon = Device.OnPlatform<FileImageSource>("","", "reprint.png"),
                Command = new Command(() =>
                {
                    printLabel();
                })
            };
            ToolbarItems.Add(tbi);
        }

        protected override void OnAppearing()
        {
            base.OnAppearing();
            if (Device.RuntimePlatform == Device.Android)
            {
                // Pan shifts the page up so the focused entry stays visible above the keyboard,
                // instead of shrinking the layout.
                Xamarin.Forms.PlatformConfiguration.AndroidSpecific.Application.UseWindowSoftInputModeAdjust(
                        Xamarin.Forms.Application.Current.On<Xamarin.Forms.PlatformConfiguration.Android>(),
                        Xamarin.Forms.PlatformConfiguration.AndroidSpecific.WindowSoftInputModeAdjust.Pan);
            }
        }

        protected override void OnDisappearing()
        {
            base.OnDisappearing();
            if (Device.RuntimePlatform == Device.Android)
            {
                // Puts the app-wide mode back to Resize so pages shown after this one get the
                // resizing behaviour again.
                Xamarin.Forms.PlatformConfiguration.AndroidSpecific.Application.UseWindowSoftInputModeAdjust(
                        Application.Current.On<Xamarin.Forms.PlatformConfiguration.Android>(),
                        Xamarin.Forms.PlatformConfiguration.AndroidSpecific.WindowSoftInputModeAdjust.Resize);
            }
        }

        /// <summary>
        /// Needs both a storage unit object and a printer before it sends anything; either one
        /// missing shows an alert and stops.
        /// </summary>
        async void printLabel()
        {
            //First validate Storage Units
            if (vm.StorageUnitObject == null)
            {
                await DisplayAlert("", Localize.GetString("Storage_Unit_Required"), Localize.GetString("Ok"));
                return;
            }
            //Then validate Printer
            if (vm.StorageUnitPrinter == null)
            {
                await DisplayAlert("", Localize.GetString("Printer_Required"), Localize.GetString("Ok"));
                return;
            }


            bool PrintAgain;

            // Each pass prints once. The loop repeats when the user answers Yes, either to the
            // retry question after a failure or to the offer of another copy.
            do
            {
                // Cleared at the start of each pass so that a pass asking no question ends the
                // loop.
                PrintAgain = false;
                Msg_Action result = await vm.PrintLabels(vm.StorageUnit);

                bool PrintedSuccessfully;
                // A Type of 0 counts as success. Any other value is a failure, and its Message is
                // shown with the retry question.
                if (result.Type == 0)
                {
                    PrintedSuccessfully = true;
                }
                else
                {
                    PrintedSuccessfully = false;
                    PrintAgain = await DisplayAlert("", result.Message + "\n\n" + Localize.GetString("Retry") + "?", Localize.GetString("Yes"), Localize.GetString("No"));
                }
                
                if (PrintedSuccessfully)
                {
                    //Offer to reprint or ask if printing another
                    if (vm.reprintLabel.gbOfferReprint)
                    {
                        //Alert user about printing again
                        if (vm.StorageUnitPrinter.HZ_ComPort.ToUpper().Trim() == "WINDOWS")
                        {
                            msg = $"Label(s) queued for printing.{Environment.NewLine}{Environment.NewLine}Do you want to print another copy?";
                        }
                        else
                        {
                            msg = $"Label(s) printed successfully.{Environment.NewLine}{Environment.NewLine}Do you want to print another copy?";
                        }
                        PrintAgain = await DisplayAlert("", msg, Localize.GetString("Yes"), Localize.GetString("No"));
                    }
                    else
                    {
                        if (vm.StorageUnitPrinter.HZ_ComPort.ToUpper().Trim() == "WINDOWS")
                        {
                            msg = "Label(s) queued for printing.";
                        }
                        else
                        {
                            msg = "Label(s) printed successfully.";
                        }
                        await DisplayAlert("", msg, Localize.GetString("Ok"));
                    }
                }
            } while (PrintAgain);

            // Runs once, after the last print pass, and then clears the unit text so the next
            // reprint starts empty.
            vm.SyncCreated();

            vm.StorageUnit = "";
        }

        public RePrintLabelPage (string displayName, List<HZP_MobileMenusAppletDetails> appParams) : this()
        {
            this.Title = displayName;
            this.BindingContext = this.vm = new ReprintLabelViewModel(this.Navigation, appParams);
            vm.LoadAllCommand.Execute(false);
            // Async void and not awaited, so the constructor returns before the preset unit,
            // printer and count are applied.
            ValidateTheParameters();
        }

        /// <summary>
        /// A null scan or selection clears the printer and disables the stepper and count entry, so
        /// a count can only be set once a printer is chosen.
        /// </summary>
        public void StorageUnitPrinterChange(object sender, QRCodeData qrCode)
        {
            if (qrCode == null || qrCode.SelectedItem == null)
            {
                pStorageUnitPrinter.SelectedItem = null;
                sSUStepper.IsEnabled = false;
                eNumberOfUnitLabels.IsEnabled = false;
                return;
            }

            pStorageUnitPrinter.SelectedItem = (HZP_Printers)qrCode.SelectedItem;

            sSUStepper.IsEnabled = true;
            eNumberOfUnitLabels.IsEnabled = true;
        }

        /// <summary>
        /// Caps the entry at 99, so typing 150 resets it to "99". Text that does not parse gives 0
        /// and is left as typed.
        /// </summary>
        void OnTextChanged(object sender, EventArgs e)
        {
            var entry = (Entry)sender;
            int n = 0;

            int.TryParse(entry.Text, out n);
            if (n > 99)
            {
                entry.Text = "99";
            }
        }

        /// <summary>
        /// Guards against re-entry while the lookup below is awaited. Calls that arrive during that
        /// time are dropped, not queued, and every exit path resets the flag.
        /// </summary>
        bool validating = false;
        async void validateStorageUnit(object s, QRCodeData qrCode)
        {
            if (validating)
            {
                return;
            }
            validating = true;


            // Input that carries an error or is blank clears the current unit without showing an
            // alert.
            if ((!string.IsNullOrWhiteSpace(qrCode.ErrorMessage)) || 
                (string.IsNullOrWhiteSpace(qrCode.OriginalInputValue)))
            {
                vm.StorageUnitObject = null;
                validating = false;
                return;
            }

            string original = qrCode.OriginalInputValue;

            // A decoded UnitID takes priority over the raw scanned text.
            if (!string.IsNullOrWhiteSpace(qrCode.UnitID))
            {
                original = qrCode.UnitID;
            }

            ebStorageUnit.Text = original;

            // If the unit is unknown, the user is alerted and both the entry and the unit object
            // are cleared.
            if (!await vm.setStorageUnitByString(original))
            {
                await DisplayAlert("", Localize.GetString("Storage_Unit_does_not_exist"), Localize.GetString("Ok"));
                ebStorageUnit.Text = "";
                vm.StorageUnitObject = null;
                validating = false;
                return;
            }

            validating = false;
        }

        async void ValidateTheParameters()
        {
            // Applies presets from the applet parameters. A printer value of "NOLABEL" is skipped,
            // and a label count of 0 keeps the view model's default.
            if (vm.reprintLabel.gsUnitToUse != null)
            {
                await vm.setStorageUnitByString(vm.reprintLabel.gsUnitToUse);
            }

            if (vm.reprintLabel.gsPrinterToUse != null && vm.reprintLabel.gsPrinterToUse != "NOLABEL")
            {
                await vm.setStorageUnitPrinterByString(vm.reprintLabel.gsPrinterToUse);
            }

            if (vm.reprintLabel.giParamNumOfUnitLabels != 0)
            {
                vm.NumberOfUnitLabels = (int)vm.reprintLabel.giParamNumOfUnitLabels;
            }

        }
    }
}
