/*
 * Hosts the quantify workflow as tabs that all share one QuantifyViewModel, passed by ref to the
 * basic, content, weight and optional printing pages. The Done toolbar item runs QuantifyWaste. It
 * checks the shared quantifyWaste state in a fixed order and alerts and stops at the first
 * failure. Otherwise it submits through vm.QuantifyWaste and shows every returned message. On
 * success it may print labels with a retry prompt, then clears the storage unit fields and returns
 * to the first tab. While the page is visible, Android uses resize for the soft keyboard; pan is
 * restored when the page disappears.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.Threading.Tasks;
using Xamarin.Forms;
using Xamarin.Forms.PlatformConfiguration.AndroidSpecific;
using Application = Xamarin.Forms.Application;
using HazMat.Clients.Portable;
using MvvmHelpers;
using HazMat.DataObjects;
using HazMat.DataObjects.HelperObjects;
using HazMat.Utils.Helpers;

namespace HazMat.Clients.UI.Pages.HazMat
{
    class QuantifyNavigationPage : Xamarin.Forms.TabbedPage
    {
        QuantifyViewModel vm;

        public QuantifyNavigationPage()
        {
            // Sets the shared Globals.App before any child page or view model is built.
            Globals.App = App.current;

            
            // QuantifyWaste is async void, so the command returns at its first await. The IsBusy
            // check inside it stops a second tap from starting an overlapping run.
            var tbi = new ToolbarItem
            {
                Text = Localize.GetString("LABEL_Done"),
                Command = new Command(() => QuantifyWaste())

            };

            // The third OnPlatform value is used on WinPhone, so only there does the item get an
            // icon.
            tbi.Icon = Device.OnPlatform("", "", "calc.png");

            ToolbarItems.Add(tbi);

        }

        /// <summary>
        /// The chained constructor has already added the toolbar item. vm is set only here.
        /// </summary>
        public QuantifyNavigationPage(string displayName, List<HZP_MobileMenusAppletDetails> appParams) : this()
        { 
            Title = displayName;

            vm = new QuantifyViewModel(Navigation, appParams);

            // Each new page starts with no labels requested and a compliance date of the time the
            // page was created.
            vm.quantifyWaste.NumOfLabeles = 0;
            vm.quantifyWaste.ComplianceDate = DateTime.Now;

            // Tab order matters: Children[0], the basic page, is where the page returns after a
            // successful quantify.
            Children.Add(new QuantifyBasicPage(ref vm));
            Children.Add(new QuantifyContentPage(ref vm));
            Children.Add(new QuantifyWeightPage(ref vm));

            // The printing tab is added only off iOS and when the configured giNUMOFLABELS is
            // non-zero. This is separate from NumOfLabeles, which was just reset.
            if (Device.RuntimePlatform != Device.iOS && vm.quantifyWaste.giNUMOFLABELS != 0 )
            {
                Children.Add(new QuantifyPrintingPage(ref vm));
            }
        }

        protected override void OnAppearing()
        {
            base.OnAppearing();

            // Resize shrinks the page when the keyboard opens instead of covering entries.
            // OnDisappearing switches back to Pan.
            if (Device.RuntimePlatform == Device.Android)
            {
                Application.Current.On<Xamarin.Forms.PlatformConfiguration.Android>()
                        .UseWindowSoftInputModeAdjust(WindowSoftInputModeAdjust.Resize);

            }

            // Loads only when the list exists and is empty. A null vm or null StorageUnits gives
            // null, not 0, so no load runs.
            if (vm?.StorageUnits?.Count == 0)
            {
                vm?.LoadAllCommand?.Execute(false);
            }

            UpdatePage();
        }

        protected override void OnDisappearing()
        {

            base.OnDisappearing();

            if (Device.RuntimePlatform == Device.Android)
            {
                Application.Current.On<Xamarin.Forms.PlatformConfiguration.Android>()
                        .UseWindowSoftInputModeAdjust(WindowSoftInputModeAdjust.Pan);

            }

        }

        void UpdatePage()
        {

        }

        async void QuantifyWaste()
        {
            if (vm.IsBusy)
                return;

            vm.IsBusy = true;

            // Checks run in this order, and each one clears IsBusy before its alert so Done works
            // again afterward. The status checks below use StorageUnitObject.HZ_Unit, which this
            // first check guarantees is not null.
            if (vm.quantifyWaste.StorageUnitObject == null)
            {
                string result = Localize.GetString("Storage_Unit_Required");
                vm.IsBusy = false;
                await DisplayAlert("", result, Localize.GetString("Ok"));
                return;
            }

            if (vm.quantifyWaste.QuantifiedStatusOfWasteInUnit == Enums.eUnitWasteQuantifiedStatus.Error)
            {
                vm.IsBusy = false;
                string tmpString =  Localize.GetString("Operation_Cannot_Be_Performed") + Environment.NewLine + Environment.NewLine
                                    + String.Format(Localize.GetString("Error_Determining_Quantified_Status_Of_Unit_X"), vm.quantifyWaste.StorageUnitObject.HZ_Unit);
                await DisplayAlert("", tmpString, Localize.GetString("Ok"));
                return;
            }

            if (vm.quantifyWaste.QuantifiedStatusOfWasteInUnit == Enums.eUnitWasteQuantifiedStatus.ContainsNoTrackedItem)
            {
                vm.IsBusy = false;
                string tmpString = Localize.GetString("Operation_Cannot_Be_Performed") + Environment.NewLine + Environment.NewLine
                                    + String.Format(Localize.GetString("No_Waste_Item_In_X_To_Adjust_Weight_Volume"), vm.quantifyWaste.StorageUnitObject.HZ_Unit);
                await DisplayAlert("", tmpString, Localize.GetString("Ok"));
                return;
            }

            if (vm.quantifyWaste.QuantifiedStatusOfWasteInUnit == Enums.eUnitWasteQuantifiedStatus.ContainsBothQuantifiedAndUnquantified)
            {
                vm.IsBusy = false;
                string tmpString = Localize.GetString("Operation_Cannot_Be_Performed") + Environment.NewLine + Environment.NewLine
                                    + String.Format(Localize.GetString("Unit_X_Contains_Both_Quantified_And_Unquantified_Waste"), vm.quantifyWaste.StorageUnitObject.HZ_Unit);
                await DisplayAlert("", tmpString, Localize.GetString("Ok"));
                return;
            }

            // Must come before the percentage check, which reads UOM.HZ_UOM.
            if (vm.quantifyWaste.UOM == null)
            {
                vm.IsBusy = false;
                string result = Localize.GetString("Unit_of_Measure_Required");
                await DisplayAlert("", result, Localize.GetString("Ok"));
                return;
            }

            // A unit already holding quantified waste cannot take a percentage unit. The match
            // ignores case and surrounding spaces.
            if (vm.quantifyWaste.QuantifiedStatusOfWasteInUnit == Enums.eUnitWasteQuantifiedStatus.Quantified &&
                vm.quantifyWaste.UOM.HZ_UOM.ToUpper().Trim() == "%AGE")
            {
                vm.IsBusy = false;
                string tmpString = Localize.GetString("Operation_Cannot_Be_Performed") + Environment.NewLine + Environment.NewLine
                                    + String.Format(Localize.GetString("Unit_X_Is_Quantified_Cannot_Set_Unquantified"), vm.quantifyWaste.StorageUnitObject.HZ_Unit);
                await DisplayAlert("", tmpString, Localize.GetString("Ok"));
                return;
            }

            // A quantity of exactly zero is rejected here. The quantity to transact is checked on
            // its own below.
            if (vm.quantifyWaste.Qty == 0)
            {
                vm.IsBusy = false;
                string result = Localize.GetString("Weight_Quantity_Required");
                await DisplayAlert("", result, Localize.GetString("Ok"));
                return;
            }

            if (vm.quantifyWaste.QtyToTransact <= 0)
            {
                vm.IsBusy = false;
                // The value is rounded to two places away from zero and the unit is lowercased.
                // For example, -2.456 in "KG" shows as "-2.46 kg".
                await DisplayAlert("", string.Format(Localize.GetString("Weight_Volume_To_Transact_Must_Be_Greater_Than_0_Value_Is_X"), 
                    Math.Round(vm.quantifyWaste.QtyToTransact, 2, MidpointRounding.AwayFromZero).ToString().Trim() 
                    + " " + vm.quantifyWaste.UOM.HZ_UOM.ToString().ToLower()), Localize.GetString("Ok"));
                return;
            }

            bool successful = false;
            // IsBusy stays set while the view model submits and is cleared before any message is
            // shown.
            List<Msg_Action> MList = await vm.QuantifyWaste();

            vm.IsBusy = false;

            //handle all the messages in the List
            if (MList.Count > 0)
            {
                // Messages are shown one at a time in list order. Once a Type 0 message is seen,
                // successful stays true. When printing will follow, the power-on warning is added
                // to that message and to every later one.
                foreach (Msg_Action ma in MList)
                {
                    if (ma?.Type == 0)
                    {
                        successful = true;
                    }

                    if( successful &&
                        Device.RuntimePlatform != Device.iOS &&
                        vm.quantifyWaste.StorageUnitPrinter != null &&
                        vm.quantifyWaste.NumOfLabeles > 0)
                    {
                        await DisplayAlert("", string.Format(ma.Message + "\n\n" + Localize.GetString("Now_going_to_print_labels_so_ensure_printer_is_powered_on")), Localize.GetString("Ok"));
                    }
                    else
                    {
                        await DisplayAlert("", ma.Message, Localize.GetString("Ok"));
                    }
                    
                    // A short pause between alerts.
                    await Task.Delay(100);

                }
        }
            
            // Runs only after every message has been shown. If nothing succeeded, all state is
            // left as it is so the user can correct and retry.
            if (successful)
            {
                if (Device.RuntimePlatform != Device.iOS)
                {
                    if ( vm.quantifyWaste.StorageUnitPrinter != null &&
                        vm.quantifyWaste.NumOfLabeles > 0)
                    {
                        bool PrintSuccess = true;
                        // Repeats PrintLabels for the unit, passing an empty second argument. A
                        // Type 0 result ends the loop. On failure the user is asked to retry: Yes
                        // prints again and No ends the loop. Either way, the reset below follows.
                        do
                        {
                            //Print the Labels
                            Msg_Action m = await vm.PrintLabels(vm.quantifyWaste.Unit, "");

                            if (m?.Type == 0)
                            {
                                PrintSuccess = false;
                            }
                            else
                            {
                                PrintSuccess = await DisplayAlert("", m.Message + "\n\n" + Localize.GetString("Retry") + "?", Localize.GetString("Yes"), Localize.GetString("No"));
                            }

                            await Task.Delay(100);

                        } while (PrintSuccess);

                        // Clears the quantity, unit and tracked sources, calls SyncCreated and
                        // returns to the first tab. This same reset appears in all three success
                        // branches.
                        vm.WasteQty = 0;
                        vm.StorageUnit = null;
                        vm.StorageUnitObject = null;
                        vm.SourceTrackedObjects.Clear();
                        vm.SyncCreated();
                        CurrentPage = Children[0];
                    }
                    else  //vm.quantify.StorageUnitPrinter == null || giNUMOFLABELS = 0
                    {
                        //we have no printer or the number of labels to print are zero
                        vm.WasteQty = 0;
                        vm.StorageUnit = null;
                        vm.StorageUnitObject = null;
                        vm.SourceTrackedObjects.Clear();
                        vm.SyncCreated();
                        CurrentPage = Children[0];

                        return;
                    }
        }
                else //ios 
                {
                    // iOS has no label printing, so a successful quantify resets straight away.
                    vm.WasteQty = 0;
                    vm.StorageUnit = null;
                    vm.StorageUnitObject = null;
                    vm.SourceTrackedObjects.Clear();
                    vm.SyncCreated();
                    CurrentPage = Children[0];
                }

            }
        }

    }
}
