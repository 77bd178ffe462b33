/*
 * Drives the combine workflow: a tabbed page whose tabs (basic, source, target, and optionally
 * printing) all receive the same CombineViewModel, while a toolbar button runs the combine. The
 * combine step gathers the source units flagged as moving, checks that there is a target and that
 * it differs from a lone source, asks for confirmation, attaches GPS if it can get it, then calls
 * the view model to combine. Returned messages are shown one by one, and on success labels are
 * printed with a retry prompt. The view model's state is then reset and the first tab is shown
 * again.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using HazMat.Clients.Portable;
using HazMat.DataObjects;
using HazMat.DataObjects.HelperObjects;
using HazMat.Utils.Helpers;
using Plugin.Geolocator;
using Plugin.Geolocator.Abstractions;
using Xamarin.Forms;

namespace HazMat.Clients.UI.Pages.HazMat
{
    class CombineNavigationPage : TabbedPage
    {
        /// <summary>
        /// Built only by the two-argument constructor and passed to every tab, so all tabs read and
        /// write the same instance.
        /// </summary>
        CombineViewModel vm;
        string msg = "";

        /// <summary>
        /// Adds the toolbar button that starts combineWaste; its icon is set only on the third
        /// OnPlatform target.
        /// </summary>
        public CombineNavigationPage()
        {
            ToolbarItems.Add(new ToolbarItem
            {
                Text = Localize.GetString("LABEL_Done"),
                Command = new Command(() => { combineWaste(); }),
                Icon = Device.OnPlatform<string>("", "", "combine.png")
            });
        }

        public CombineNavigationPage(string displayName, List<HZP_MobileMenusAppletDetails> appParams) : this()
        {
            Title = displayName;
            vm = new CombineViewModel(Navigation, appParams);
            //Add the Source Contents Page
            Children.Add(new CombineBasicPage(ref vm));
            // Tab order is basic, source, target, then printing, and combineWaste returns to index
            // 0 once a combine succeeds.
            Children.Add(new CombineSourceContentPage(ref vm));
            //Add the Target Page
            Children.Add(new CombineTargetContentPage(ref vm));
            //Add the Printing Page
            if (Device.RuntimePlatform != Device.iOS && vm.combineObject.giNumLabel != 0)
            {
                // The printing tab is added only off iOS and only when the combine object has a
                // nonzero default label count.
                Children.Add(new CombinePrintingPage(ref vm));
            }
        }

        protected override void OnAppearing()
        {
            base.OnAppearing();
            if (Device.RuntimePlatform == Device.Android)
            {
                // Resize is an application-wide setting, so it is applied only while this page is
                // visible and Pan is restored in OnDisappearing.
                Xamarin.Forms.PlatformConfiguration.AndroidSpecific.Application.UseWindowSoftInputModeAdjust(Xamarin.Forms.Application.Current.On<Xamarin.Forms.PlatformConfiguration.Android>(), Xamarin.Forms.PlatformConfiguration.AndroidSpecific.WindowSoftInputModeAdjust.Resize);
            }
            UpdatePage();
        }

        protected override void OnDisappearing()
        {
            base.OnDisappearing();
            if (Device.RuntimePlatform == Device.Android)
            {
                Xamarin.Forms.PlatformConfiguration.AndroidSpecific.Application.UseWindowSoftInputModeAdjust(Xamarin.Forms.Application.Current.On<Xamarin.Forms.PlatformConfiguration.Android>(), Xamarin.Forms.PlatformConfiguration.AndroidSpecific.WindowSoftInputModeAdjust.Pan);
            }
        }

        void UpdatePage()
        {
            bool focus = false;
            // LoadAllCommand runs only while the view model has no printers; with no view model
            // the null checks make this do nothing.
            if ((vm?.Printers?.Count ?? 0) == 0 || focus)
            {
                vm?.LoadAllCommand?.Execute(focus);
            }
        }

        private async void combineWaste()
        {
            //Prevent Double Tap/Click
            if (vm.IsBusy)
                return;
            // IsBusy blocks a second tap while this runs, and every early return below clears it
            // again.
            vm.IsBusy = true;

            //Load Sources That Will Need to be Combined
            vm.SourceUnitsToCombine = new List<Storage_Xref_Waste>();
            foreach (GroupedStorageUnitCollection<string, Storage_Xref_Waste> group in vm.StorageUnits_XRef_Waste_Grouped)
            {
                GroupedStorageUnitCollection<string, Storage_Xref_Waste> iGroup;
                // A group with zero items is swapped for the same-keyed group in the copy
                // collection, so its moving units are still collected.
                if (group.Count == 0) //This means that the only object in the group is an Add New Label
                    iGroup = vm.StorageUnits_XRef_Waste_GroupedCopy.Where(g => g.Key == group.Key).ToList()[0];
                else
                    iGroup = group;
                vm.SourceUnitsToCombine.AddRange(iGroup.Where(su => su.IsMoving == true));
            }

            //Check to see if things have been properly submitted
            if (vm.SourceUnitsToCombine.Count <= 0)
            {
                vm.IsBusy = false;
                await DisplayAlert("", Localize.GetString("Combine_Source_Unit_None_Selected"), Localize.GetString("Ok"));
                return;
            }

            if (vm.combineObject.ToStorageUnit == null)
            {
                vm.IsBusy = false;
                await DisplayAlert("", Localize.GetString("Combine_Target_Unit_Not_Specified"), Localize.GetString("Ok"));
                return;
            }

            // A single source that is also the target is rejected; with several sources the target
            // is removed from the list below instead.
            if (vm.SourceUnitsToCombine.Count == 1 && vm.SourceUnitsToCombine.FirstOrDefault().HZ_Unit == vm.combineObject.ToStorageUnit.HZ_Unit)
            {
                vm.IsBusy = false;
                await DisplayAlert("", Localize.GetString("Target_Unit_is_the_same_as_Source_Unit"), Localize.GetString("Ok"));
                return;
            }

            //Ask Prompt to see if things are correct
            Storage_Xref_Waste toRemove = vm.SourceUnitsToCombine.SearchByUnit(vm.combineObject.ToStorageUnit.HZ_Unit).FirstOrDefault();
            if (toRemove != null)
                vm.SourceUnitsToCombine.Remove(toRemove);

            // For example, three remaining sources fill the multiple-unit text with 3 and the
            // target unit; a single source fills in both unit IDs.
            if (vm.SourceUnitsToCombine.Count == 1)
            {
                msg = Localize.GetString("Combine_contents_of_Unit_X_into_Unit_Y");
                msg = string.Format(msg, vm.SourceUnitsToCombine.FirstOrDefault().HZ_Unit, vm.combineObject.ToStorageUnit.HZ_Unit);
            }
            else
            {
                msg = Localize.GetString("Combine_Multiple_Units_Into_Target_Unit");
                msg = string.Format(msg, vm.SourceUnitsToCombine.Count, vm.combineObject.ToStorageUnit.HZ_Unit);
            }

            if (!await DisplayAlert("", msg, Localize.GetString("Yes"), Localize.GetString("No")))
            {
                //They Do Not Want to go through with this
                vm.IsBusy = false;
                return;
            }

            //Get GPS Cordinates If Possible
            try
            {
                // Waits up to one second; if the lookup throws, GPS keeps whatever value it had
                // and the combine goes ahead.
                Position position = await Globals.location.GetPositionAsync(TimeSpan.FromMilliseconds(1000));
                vm.combineObject.GPS = position.Latitude + "," + position.Longitude;
            }
            catch (Exception)
            {
                //Could not get GPS
            }

            var successful = false;
            var messagesToDisplay = await vm.CombineUnits();
            vm.IsBusy = false;
            string StorageUnit = "";
            string TrackingID = "";

            //Display Messages associated with the execution of this function 1 by 1
            if (messagesToDisplay.Count > 0)
            {
                // A Type 0 message records the unit and tracking IDs and marks success; from then
                // on every message, including later ones, carries the printer notice when printing
                // will follow.
                foreach (Msg_Action msg in messagesToDisplay)
                {
                    if (msg.Type == 0)
                    {
                        StorageUnit = msg.UnitIDs;
                        TrackingID = msg.TrackingIDs;
                        successful = true;
                    }

                    if (successful && Device.RuntimePlatform != Device.iOS && vm.combineObject.StorageUnitPrinter != null && vm.combineObject.StorageUnitQty > 0)
                        await DisplayAlert("", string.Format(msg.Message + "\n" + Localize.GetString("Now_going_to_print_labels_so_ensure_printer_is_powered_on")), Localize.GetString("Ok"));
                    else
                        await DisplayAlert("", msg.Message, Localize.GetString("Ok"));

                    //Wait Marginal Amount Of Time Before Next Alert to ensure User does not miss a message
                    await System.Threading.Tasks.Task.Delay(100);
                }
            }

            if (successful)
            {
                if (!(Device.RuntimePlatform == Device.iOS)) //Cannot Print On iOS
                {
                    if (vm.combineObject.StorageUnitPrinter != null && vm.combineObject.StorageUnitQty > 0)
                    {
                        bool PrintSuccess = true;
                        // Repeats only when PrintLabels fails and the user answers Yes to retry; a
                        // Type 0 result or a No ends the loop.
                        do
                        {
                            //Print Labels
                            Msg_Action funcResults = await vm.PrintLabels(StorageUnit, TrackingID);
                            if (funcResults.Type == 0)
                                PrintSuccess = false;
                            else
                            {
                                //Something Went Wrong
                                PrintSuccess = await DisplayAlert("", funcResults.Message + "\n" + Localize.GetString("Retry"), Localize.GetString("Yes"), Localize.GetString("No"));
                            }

                            await System.Threading.Tasks.Task.Delay(100);
                        } while (PrintSuccess); //End of Printing Loop because printing was not successful and user wanted to retry printing
                    }
                }
                // After a successful combine the new records are synced, the lists and counters
                // are cleared, and the user is sent back to the first tab.
                vm.SyncCreated();
                vm.ClearLists();
                vm.StorageUnitQty = 0;
                vm.Unit_Counter = 0;
                vm.Unit_Counter_ToCombine = 0;
                vm.ToStorageUnitObject = null;
                vm.FromStorageUnitObject = null;
                vm.UnitIDToMove = "";
                vm.MoveToText = "";
                CurrentPage = Children[0];
            }
        }
    }
}
