/*
 * Hosts the waste reclassification tabs (basic, content and an optional printing page), which all
 * share one ReclassifyWasteViewModel passed by reference. The Done toolbar item runs
 * reclassifyWaste. It gathers the units marked as moving, checks that there is at least one unit
 * and a waste code, asks for confirmation and stamps the GPS position when one can be read. It
 * then calls ReclassifyUnits, shows each returned message, prints labels with retries and resets
 * the view model for the next batch. On Android the soft keyboard resizes the window while this
 * page is shown and pans after it disappears.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Threading.Tasks;
using HazMat.Clients.Portable;
using HazMat.Clients.UI.Helpers;
using HazMat.DataObjects;
using HazMat.DataObjects.HelperObjects;
using HazMat.Utils.Helpers;
using MvvmHelpers;
using Plugin.Geolocator.Abstractions;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace HazMat.Clients.UI.Pages.HazMat
{
    class ReclassifyWasteNavigationPage : TabbedPage
    {
        // MARK: View Model
        ReclassifyWasteViewModel vm;
        ReclassifyWasteViewModel ViewModel => vm ?? (vm = BindingContext as ReclassifyWasteViewModel);

        // MARK: Constructor
        public ReclassifyWasteNavigationPage()
        {
            // Stores the current application in Globals; reclassifyWaste later reads
            // Globals.location from the same class.
            Globals.App = App.current;


            // Toolbar
            ToolbarItems.Add(new ToolbarItem()
            {
                Text = Localize.GetString("LABEL_Done"),
                Icon = Device.OnPlatform("", "", "classify.png"),
                Command = new Command(() => reclassifyWaste())
            });
        }

        public ReclassifyWasteNavigationPage(string displayName, List<HZP_MobileMenusAppletDetails> appParams) : this()
        {

            Title = displayName;

            // Set up view model
            BindingContext = vm = new ReclassifyWasteViewModel(Navigation, appParams);
            // Defaults for a new batch: the waste date is now and the label count is zero.
            vm.reclassifyedUnits.WasteDate = DateTime.Now;
            vm.reclassifyedUnits.NumLabels = 0;

            
            UpdatePage();

            // Add child pages
            Children.Add(new ReclassifyWasteBasicPage(ref vm));
            Children.Add(new ReclassifyWasteContentPage(ref vm));


            // The printing tab is added only when not on iOS and giNumLabels is not exactly 0. A
            // null giNumLabels still adds it.
            if (Device.RuntimePlatform != Device.iOS && !(vm.reclassifyedUnits.giNumLabels != null && vm.reclassifyedUnits.giNumLabels == 0))
            {
                Children.Add(new ReclassifyWastePrintingPage(ref vm));
            }

            // Storage units are loaded after all tabs exist, so each child page sees the same
            // populated view model.
            vm.LoadStorageUntisCommand.Execute(false);

        }

        protected override void OnAppearing()
        {
            base.OnAppearing();

            // Resize keeps the entries visible above the keyboard while this page is shown.
            // OnDisappearing sets Pan again when the page is left.
            if (Device.RuntimePlatform == Device.Android)
                Xamarin.Forms.PlatformConfiguration.AndroidSpecific.Application.SetWindowSoftInputModeAdjust(Xamarin.Forms.Application.Current, Xamarin.Forms.PlatformConfiguration.AndroidSpecific.WindowSoftInputModeAdjust.Resize);

            UpdatePage();
        }
        protected override void OnDisappearing()
        {
            base.OnDisappearing();
            if (Device.RuntimePlatform == Device.Android)
                Xamarin.Forms.PlatformConfiguration.AndroidSpecific.Application.SetWindowSoftInputModeAdjust(Xamarin.Forms.Application.Current, Xamarin.Forms.PlatformConfiguration.AndroidSpecific.WindowSoftInputModeAdjust.Pan);
        }

        // MARK: UI Manipulation
        void UpdatePage()
        {
            bool aBool = false;
            int? iCount = ViewModel?.StorageUnits?.Count;
            aBool = (iCount ?? 0) == 0 || aBool;
        }

        // MARK: Reclassify Waste
        async void reclassifyWaste()
        {
            // This guard stops a second tap on Done while a reclassification is running.
            if (vm.IsBusy)
                return;

            // Check for at least one storage units being added
            List<Storage_Xref_Waste> ls = new List<Storage_Xref_Waste>();
            foreach (GroupedStorageUnitCollection<string, Storage_Xref_Waste> group in vm.StorageUnitsGrouped)
            {
                GroupedStorageUnitCollection<string, Storage_Xref_Waste> aGroup;
                // A collapsed group shows no items because they were moved into
                // StorageUnitsGroupedCopy, so its units are read from the copy group with the same
                // key. Only units with IsMoving == true are collected.
                if (group.Count == 0)
                {
                    aGroup = vm.StorageUnitsGroupedCopy.Where(g => g.Key == group.Key).ToList()[0];
                }
                else
                {
                    aGroup = group;
                }
                ls.AddRange(aGroup.Where(su => su.IsMoving == true));
            }
            // The selection is stored on the view model before validation, even when it turns out
            // to be empty.
            vm.ReclassifiedUnits = ls;
            if (ls.Count <= 0)
            {
                vm.IsBusy = false;
                await DisplayAlert("", Localize.GetString("At_Least_One_Storage_Unit_is_Required"), Localize.GetString("Ok"));
                return;
            }

            if (vm.WasteCode == null)
            {
                vm.IsBusy = false;
                await DisplayAlert("", Localize.GetString("Waste_Code_Required"), Localize.GetString("Ok"));
                return;
            }
            
            String aString = Localize.GetString("Reclassify_X_Units_to_Waste_Y");
            // The count of selected units and the target waste code's description fill the
            // placeholders of the localized prompt. Answering No leaves everything unchanged.
            if (!(await DisplayAlert("", String.Format(aString, ls.Count, vm.reclassifyedUnits.ToWasteCode.HZ_Description), Localize.GetString("Yes"), Localize.GetString("No"))))
            {
                vm.IsBusy = false;
                return;
            }

            // Reclassify
            vm.IsBusy = true;

            // Get GPS Data
            try
            {
                // Waits at most one second for a fix. On any failure, GPS keeps its previous value
                // and reclassification continues.
                Position position = await Globals.location.GetPositionAsync(TimeSpan.FromMilliseconds(1000));
                vm.reclassifyedUnits.GPS = $"{position.Latitude},{position.Longitude}";
            }
            catch (Exception)
            {
            }

            bool successful = false;
            var msgs = await vm.ReclassifyUnits();
            
            vm.IsBusy = false;

            // Messages are shown one at a time, 100 ms apart. Once an OK message has been seen,
            // successful stays true, and that message and the later ones get the printer notice
            // when printing applies (not iOS, a printer chosen and NumLabels above zero).
            if (msgs .Count > 0)
            {
                foreach (Msg_Action item in msgs)
                {
                    if (item.Type == (int)Msg_Action_Types.OK)
                    {
                        successful = true;
                    }
                    if (successful && Device.RuntimePlatform != Device.iOS && vm.reclassifyedUnits.Printer != null && vm.reclassifyedUnits.NumLabels > 0)
                    {
                        await DisplayAlert("", string.Format(item.Message + "\n\n" + Localize.GetString("Now_going_to_print_labels_so_ensure_printer_is_powered_on")), Localize.GetString("Ok"));
                    }
                    else
                    {
                        await DisplayAlert("", item.Message, Localize.GetString("Ok"));
                    }
                    await Task.Delay(100);
                }
            }

            if (successful)
            {
                // Print Labels
                if (Device.RuntimePlatform != Device.iOS)
                {
                    if (vm.reclassifyedUnits.Printer != null && vm.reclassifyedUnits.NumLabels > 0)
                    {
                        // Each printable unit is printed in turn. After a failed print the user is
                        // asked whether to retry: Yes repeats the same unit, while No or a
                        // successful print moves to the next one. For example, a failure, then
                        // Yes, then an OK result gives two attempts for that unit.
                        for (int i = 0; i < vm.PrintableUnits.Count; i++)
                        {
                            bool PrintSuccess = true;
                            do
                            {
                                var msg = await vm.PrintLabels(vm.PrintableUnits[i]);
                                if (msg.Type != (int)Msg_Action_Types.OK)
                                {
                                    PrintSuccess = await DisplayAlert("", msg.Message + "\n\n" + Localize.GetString("Retry") + "?", Localize.GetString("Yes"), Localize.GetString("No"));
                                }
                                else
                                    PrintSuccess = false;

                                await Task.Delay(100);

                            } while (PrintSuccess == true);
                        }

                        // Clear Waste Code
                        vm.WasteCode = null;

                        // Clear Units
                        vm.StorageUnits.ReplaceRange(new ObservableRangeCollection<Storage_Xref_Waste>());
                        vm.SortUnits();
                        vm.SyncCreated();

                        // On Success, go back to Basic
                        this.CurrentPage = this.Children[0];
                    }
                    else
                    {
                        // Clear Waste Code
                        vm.WasteCode = null;

                        // Clear Units
                        vm.StorageUnits.ReplaceRange(new ObservableRangeCollection<Storage_Xref_Waste>());
                        vm.SortUnits();
                        vm.SyncCreated();                            

                        // On Success, go back to Basic
                        this.CurrentPage = this.Children[0];
                    }
                }
                else
                {
                    // Clear Waste Code
                    vm.WasteCode = null;

                    // Clear Units
                    vm.StorageUnits.ReplaceRange(new ObservableRangeCollection<Storage_Xref_Waste>());
                    vm.SortUnits();
                    vm.SyncCreated();

                    // On Success, go back to Basic
                    this.CurrentPage = this.Children[0];
                }
            }

            // Clears the busy flag on every path that reaches the end, including when no OK
            // message came back.
            vm.IsBusy = false;
        }
    }
}
