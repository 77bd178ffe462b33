using System;
using System.Collections.Generic;
using System.Text;

using Xamarin.Forms;
using Xamarin.Forms.PlatformConfiguration.AndroidSpecific;

using HazMat.Clients.Portable;
using HazMat.DataObjects;
using HazMat.DataObjects.HelperObjects;
using System.Threading.Tasks;
using MvvmHelpers;
using Plugin.Media;
using Plugin.Media.Abstractions;
using Xamarin.Forms.Xaml;
using HazMat.Utils.Helpers;

namespace HazMat.Clients.UI.Pages.HazMat
{
    public partial class ReceiveBasicPage : ContentPage
    {
        ReceiveViewModel vm;
        List<string> BtnOptions;
        bool validating;

        public ReceiveBasicPage()
        {
            BtnOptions = new List<string>() { Localize.GetString("All_Waste"), Localize.GetString("For_Zone") };
            InitializeComponent();
            Icon = Device.OnPlatform("home.png", "", "");
            // Sets the unit-type combo box to highlight matching text as the user types.
            pUnitType.DisplayStyle = Syncfusion.SfComboBox.XForms.ComboBoxStyle.HighlightedText;
        }

        public ReceiveBasicPage(string displayName, List<HZP_MobileMenusAppletDetails> appParams) : this()
        {
            vm = new ReceiveViewModel(Navigation,appParams);
            BindingContext = vm;
            // Every platform gets 10 horizontal padding here, with 20 on top and 5 at the bottom.
            Padding = new Thickness(Device.OnPlatform(10, 10, 10), 20, Device.OnPlatform(10, 10, 10), 5);
            Title = displayName;

            var ToolBtn = new ToolbarItem();

            ToolBtn.Text = Localize.GetString("LABEL_Done");
            ToolBtn.Command = new Command(() =>
            {
                performTransaction();
            });
            ToolBtn.Icon = Device.OnPlatform("", "", "receive.png");
            ToolbarItems.Add(ToolBtn);

            // ValidateTheParameters is async void, so the constructor returns before its awaited
            // lookups finish.
            ValidateTheParameters();
        }

        /// <summary>
        /// Used when the page is a tab of a parent page; no toolbar button is added here, so the
        /// parent's Done button drives the transaction.
        /// </summary>
        public ReceiveBasicPage(ref ReceiveViewModel vm) : this()
        {
            this.vm = vm;
            BindingContext = vm;
            // Horizontal padding is 10 on iOS and Android and 0 on the third OnPlatform target.
            Padding = new Thickness(Device.OnPlatform(10, 10, 0), 20, Device.OnPlatform(10, 10, 0), 5);

            ValidateTheParameters();
        }

        async void performTransaction()
        {
            // Ignores a tap while a receive is already in progress.
            if (vm.IsBusy) { return; }
            vm.IsBusy = true;
            bool successful = false;
            var Results = new List<Msg_Action>();


            Results = await vm.PerformReceiveOperation();

            vm.IsBusy = false;

            string StorageUnit = "";
            string TrackingID = "";

            if (Results.Count > 0)
            {
                foreach (var msg in Results)
                {

                    // A Type 0 message carries the unit and tracking IDs used for printing; if
                    // several succeed, the last one's IDs are kept.
                    if (msg.Type == 0)
                    {
                        StorageUnit = msg.UnitIDs;
                        TrackingID = msg.TrackingIDs;
                        successful = true;
                    }

                    // Once a success has been seen, that message and every later one get the
                    // printer warning appended whenever label printing will follow.
                    if (successful && Device.RuntimePlatform != Device.iOS && vm.receiveUnit.StorageUnitPrinter != null && vm.receiveUnit.NumberOfUnitLabels > 0)
                    {
                        await DisplayAlert("", string.Format(msg.Message + "\n" + Localize.GetString("Now_going_to_print_labels_so_ensure_printer_is_powered_on")), Localize.GetString("Ok"));
                    }
                    else
                    {
                        await DisplayAlert("", msg.Message, Localize.GetString("Ok"));
                    }
                    await Task.Delay(100);

                }
            }

            if (successful)
            {
                if (Device.RuntimePlatform != Device.iOS)
                {
                    if (vm.receiveUnit.StorageUnitPrinter != null && vm.receiveUnit.NumberOfUnitLabels > 0)
                    {
                        bool PrintSuccess = true;

                        // Repeats printing until a print returns Type 0 or the user declines a
                        // retry. Example: the first print returns an error, the user taps Yes, the
                        // second print returns Type 0, and the loop ends after two attempts.
                        do
                        {
                            var PrintResult = await vm.PrintLabels(StorageUnit, TrackingID);

                            if (PrintResult.Type == 0)
                            {
                                PrintSuccess = false;
                            }
                            else
                            {
                                // The dialog returns true for Yes, so PrintSuccess here means "try
                                // again", not "printed".
                                PrintSuccess = await DisplayAlert("", PrintResult.Message + " " + Localize.GetString("Retry"), Localize.GetString("Yes"), Localize.GetString("No"));
                            }

                            await Task.Delay(100);
                        } while (PrintSuccess);


                        // Each success branch ends the same way: sync the created records and
                        // clear the unit so the form is ready for the next receive.
                        vm.SyncCreated();
                        vm.StorageUnit = null;
                        vm.StorageUnitObject = null;
                    }
                    else
                    {               
                        vm.SyncCreated();
                        vm.StorageUnit = null;
                        vm.StorageUnitObject = null;
                    }
                }
                else
                {
                    vm.SyncCreated();
                    vm.StorageUnit = null;
                    vm.StorageUnitObject = null;
                }
            }
        }



        protected override void OnAppearing()
        {
            base.OnAppearing();
            if (Device.RuntimePlatform == Device.Android)
            {
                // Resize lets the soft keyboard shrink the layout so lower entry fields stay
                // visible.
                Xamarin.Forms.Application.Current.On<Xamarin.Forms.PlatformConfiguration.Android>().UseWindowSoftInputModeAdjust(Xamarin.Forms.PlatformConfiguration.AndroidSpecific.WindowSoftInputModeAdjust.Resize);
            }
            UpdatePage();
        }

        protected override void OnDisappearing()
        {
            base.OnDisappearing();
            if (Device.RuntimePlatform == Device.Android)
            {
                // Restores Pan for other pages once this one is hidden.
                Xamarin.Forms.Application.Current.On<Xamarin.Forms.PlatformConfiguration.Android>().UseWindowSoftInputModeAdjust(Xamarin.Forms.PlatformConfiguration.AndroidSpecific.WindowSoftInputModeAdjust.Pan);
            }
        }

        void UpdatePage()
        {
            bool isOnline = false;

            // Reasons are loaded only while the list is empty, so returning to the page does not
            // reload them.
            if ((vm?.Reasons?.Count ?? 0) == 0 || isOnline)
            {
                vm?.LoadAllCommand?.Execute(isOnline);
            }
        }

        private async void validateStorageUnit(object s, QRCodeData qrCode)
        {
            validating = false;
        }

        private async void ValidateTheParameters()
        {
            // An empty or null business card parameter is skipped.
            if (vm.receiveUnit.gsBUSINESSCARD != null && vm.receiveUnit.gsBUSINESSCARD != "")
            {
                await vm.setBusinessCardByString(vm.receiveUnit.gsBUSINESSCARD);                
            }

            // With auto-creation on, the unit ID cannot be typed and the placeholder shows that it
            // will be generated.
            if (vm.receiveUnit.gbUnitAutoCreateFlag == true)
            {
                ebStorageUnit.PlaceHolder = Localize.GetString("Auto_Generated");
                ebStorageUnit.IsEnabled = false;
            }
            // A zone parameter that does not match a zone is reported with its raw value, and no
            // zone is set from it.
            if (!string.IsNullOrWhiteSpace(vm.receiveUnit.PARAM_ZoneToReceiveTo))
            {
                bool zoneSuccess = await vm.setZoneByString(vm.receiveUnit.PARAM_ZoneToReceiveTo);
                if (!zoneSuccess)
                {
                    string value = "The [ZONE TO RECEIVE BACK TO] value specified as a parameter is not a valid Zone." +
                                   "" + Environment.NewLine + Environment.NewLine +
                                   "Parameter value: " + vm.receiveUnit.PARAM_ZoneToReceiveTo + "";
                    await Globals.App.MainPage.DisplayAlert("", value, "OK");
                }

            }
            // Falls back to the signed-in user's zone when no zone was set from parameters.
            if(vm.receiveUnit.zoneToReceiveTo == null)
            {
                if(!string.IsNullOrWhiteSpace(Globals.user.HZ_Zone))
                {
                    vm.setZoneByString(Globals.user.HZ_Zone);
                }
            }
            // The unit-type picker group is hidden whenever a unit type parameter is given, even
            // if it did not match.
            if (vm.receiveUnit.gsUnitType != "" && vm.receiveUnit.gsUnitType != null)
            {
                bool unitTypeSuccess = await vm.setStorageUnitTypeByString(vm.receiveUnit.gsUnitType);
                if (!unitTypeSuccess)
                {
                    await DisplayAlert("", Localize.GetString("Storage_Unit_Type_does_not_exist"), Localize.GetString("Ok"));
                }
                groupStoraeUnitType.IsVisible = false;

            }
            if (vm.receiveUnit.gbPROMPTFORREFDATA == true)
            {
                groupRef.IsVisible = true;
            }


        }

        /// <summary>
        /// A reason with an empty code means a single identified unit: quantity is hidden and the
        /// unit ID can be entered. Any other reason shows quantity and clears and locks the unit
        /// ID. Quantity resets to "1" in both cases.
        /// </summary>
        private void pResons_SelectedIndexChanged(object sender, EventArgs e)
        {


            if (pResons.SelectedItem != null)
            {
                if ((pResons.SelectedItem as HZP_Received_Unit_Reasons).HZ_ReasonCode == "")
                {
                    groupQuantity.IsVisible = false;
                    vm.Quantity = "1";
                    ebStorageUnit.IsEnabled = true;

                }
                else
                {
                    groupQuantity.IsVisible = true;
                    vm.Quantity = "1";
                    ebStorageUnit.Text = "";
                    ebStorageUnit.IsEnabled = false;
                }
            }
        }
    }
}
