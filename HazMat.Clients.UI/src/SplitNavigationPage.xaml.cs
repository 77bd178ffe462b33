using HazMat.Clients.Portable;
using HazMat.Utils.Helpers;
using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using Xamarin.Forms;
using Xamarin.Forms.PlatformConfiguration.AndroidSpecific;

namespace HazMat.Clients.UI.Pages.HazMat
{
    class SplitNavigationPage : Xamarin.Forms.TabbedPage
    {
        /// <summary>
        /// Stays null when only the parameterless constructor runs; OnAppearing tolerates that, but
        /// SplitWaste does not check it.
        /// </summary>
        SplitViewModel vm;
        public SplitNavigationPage()
        {
            Globals.App = App.current as Xamarin.Forms.Application;
            ToolbarItems.Add(new ToolbarItem
            {
                Text = Localize.GetString("LABEL_Done"),
                Command = new Command(() => SplitWaste()),
                Icon = Device.OnPlatform<string>(iOS: "", Android: "", WinPhone: "split.png"),
            });
        }
        /// <summary>
        /// Chains to the parameterless constructor first so the Done toolbar item exists before the
        /// tabs are added.
        /// </summary>
        public SplitNavigationPage(string displayName, List<DataObjects.HZP_MobileMenusAppletDetails> appParams) : this()
        {
            Title = displayName;
            vm = new SplitViewModel(Navigation, appParams);
            // Because this sets NumOfLabeles to 0, labels are printed after a split only if a tab
            // raises it again later.
            vm.splitWaste.NumOfLabeles = 0;// Fix sync issue
            Children.Add(new SplitBasicPage(ref vm));
             Children.Add(new SplitSourceContentPage(ref vm));
             // The target tab appears only for manual target units, matching SplitWaste, which
             // requires a target unit in that case and a unit type otherwise.
             if (!vm.splitWaste.gbAutoGenStorageUnit)
             {
            Children.Add(new SplitTargetContentPage(ref vm));
             }
             Children.Add(new SplitWeightPage(ref vm));
            // Uses giNumOfLabels, not NumOfLabeles, to decide whether the printing tab exists.
            if (Device.RuntimePlatform != Device.iOS && vm.splitWaste.giNumOfLabels != 0) {
                Children.Add(new SplitPrintingPage(ref vm));
            }
        }
        protected override void OnAppearing()
        {
            base.OnAppearing();
            if (Device.RuntimePlatform == Device.Android)
            {
                // Resize is set app-wide while this page shows, and OnDisappearing switches back
                // to Pan.
                Xamarin.Forms.Application.Current.On<Xamarin.Forms.PlatformConfiguration.Android>().UseWindowSoftInputModeAdjust(WindowSoftInputModeAdjust.Resize);
            }
            try
            {
                // Loads only when the list exists and is empty; a null vm or list makes the
                // comparison false, so nothing loads. Errors go to Track with ReportErrors false
                // instead of ending the page.
                if (vm?.StorageUnits?.Count == 0)this.vm?.LoadAllCommand?.Execute(null);
            }
            catch (Exception ex) { ex.Track(ReportErrors: false); }

            UpdatePage();
        }
        protected override void OnDisappearing()
        {
            base.OnDisappearing();
            if (Device.RuntimePlatform == Device.Android)
            {
                Xamarin.Forms.Application.Current.On<Xamarin.Forms.PlatformConfiguration.Android>().UseWindowSoftInputModeAdjust(WindowSoftInputModeAdjust.Pan);
            }
        }

        void UpdatePage()
        {
        }

        /// <summary>
        /// async void because it is run by the toolbar command, so nothing awaits it and the IsBusy
        /// flag is the only guard against a second tap.
        /// </summary>
        async void SplitWaste()
        {
            if (vm.IsBusy)
                return;
            vm.IsBusy = true;
            // Each check clears IsBusy before its alert, so the user can fix the input and tap
            // Done again.
            if (vm.splitWaste.ToStorageUnitObject == null && !vm.splitWaste.gbAutoGenStorageUnit)
            {   
                vm.IsBusy = false;
                await DisplayAlert("", Localize.GetString("Storage_Unit_Required"), Localize.GetString("Ok"));
                return;
            }
            if (vm.splitWaste.gbAutoGenStorageUnit && vm.splitWaste.ToStorageUnitType == null)
            {
                vm.IsBusy = false;
                await DisplayAlert("", Localize.GetString("Storage_Unit_Type_Required"), Localize.GetString("Ok"));
                return;
            }
            // The comparison ignores case and outer spaces, so " su1 " and "SU1" count as the
            // same, and two nulls also count as the same.
            if (!vm.splitWaste.gbAutoGenStorageUnit && vm.ToStorageUnit?.ToString().ToUpper().Trim() == vm.FromStorageUnit?.ToString().ToUpper().Trim())
            {   
                vm.IsBusy = false;
                await DisplayAlert("", Localize.GetString("Source_Storage_Unit_and_Target_Storage_Unit_can_not_be_the_Same"), Localize.GetString("Ok"));
                return;
            }
            if (vm.splitWaste.SplitQty <= 0)
            {
                vm.IsBusy = false;
                await DisplayAlert("", Localize.GetString("Weight_Quantity_Required"), Localize.GetString("Ok"));
                return;
            }
            if (vm.splitWaste.UOM == null)
            {
                vm.IsBusy = false;
                await DisplayAlert("", Localize.GetString("Unit_of_Measure_Required"), Localize.GetString("Ok"));
                return;
            }
            var successful = false;
            // IsBusy is cleared once the split returns, before any message is shown.
            var Messages = await vm.SplitWaste();
            vm.IsBusy = false;
            string StorageUnit = "";
            string TrackingID = "";
            if (Messages.Count > 0)
            {
                foreach (var m in Messages)
                {
                    // Type 0 marks success; the last such message supplies the unit and tracking
                    // IDs used for printing. Once set, successful stays true for all later
                    // messages.
                    if (m.Type == 0)
                    {
                        StorageUnit = m.UnitIDs;
                        TrackingID = m.TrackingIDs;
                        successful = true;
                    }
                    // Messages shown after a success get the printer notice appended when printing
                    // will follow.
                    if (successful && Device.RuntimePlatform != Device.iOS && vm.splitWaste.StorageUnitPrinter != null && vm.splitWaste.NumOfLabeles > 0)
                    {
                        await DisplayAlert("", (string.Format(m.Message + "\n" + Localize.GetString("Now_going_to_print_labels_so_ensure_printer_is_powered_on"))), Localize.GetString("Ok"));
                    }
                    else
                    {
                        await DisplayAlert("", m.Message, Localize.GetString("Ok"));
                    }
                    await Task.Delay(100);
                }
            }
            if (successful)
            {
                if (Device.RuntimePlatform != Device.iOS)
                {
                    if (vm.splitWaste.StorageUnitPrinter != null && vm.splitWaste.NumOfLabeles > 0)
                    {
                        //Then print labels
                        var PrintSuccess = true;
                        // PrintSuccess really means print again: a failure asks Retry and loops
                        // while the user answers Yes, and a good print ends the loop.
                        do
                        {
                            var PrintMessages = await vm.PrintLabels(StorageUnit, TrackingID);
                            if (PrintMessages.Type != 0)
                            {
                                PrintSuccess = await DisplayAlert("", PrintMessages.Message + " " + Localize.GetString("Retry"), Localize.GetString("Yes"), Localize.GetString("No"));
                            }
                            else //successful print
                            {
                                PrintSuccess = false;
                            }
                            await Task.Delay(100);
                        } while (PrintSuccess);
                        // Runs after the print loop whether printing succeeded or the user gave
                        // up.
                        vm.SyncCreated();// Incrementing the created count watcher
                        vm.WasteQty = 0;
                        vm.FromStorageUnit = null;
                        vm.FromStorageUnitObject = null;
                        vm.ToStorageUnit = null;
                        vm.ToStorageUnitObject = null;
                        // Set to first page of nav
                        CurrentPage = Children[0];


                    }
                    else
                    {
                        // Same reset as the print branch, used on Android and other non-iOS
                        // devices when there is no printer or no labels.
                        vm.SyncCreated();// Incrementing the created count watcher
                        vm.WasteQty = 0;
                        vm.FromStorageUnit = null;
                        vm.FromStorageUnitObject = null;
                        vm.ToStorageUnit = null;
                        vm.ToStorageUnitObject = null;
                        // Set to first page of nav
                        CurrentPage = Children[0];
                    }
                }
                else
                {
                    // iOS never prints labels, so it always resets here; after a failed split
                    // nothing is reset and the user keeps their entries.
                    vm.SyncCreated();// Incrementing the created count watcher
                    vm.WasteQty = 0;
                    vm.FromStorageUnit = null;
                    vm.FromStorageUnitObject = null;
                    vm.ToStorageUnit = null;
                    vm.ToStorageUnitObject = null;
                    // Set to first page of nav
                    CurrentPage = Children[0];
                }
            }

        }
    }
}
