/*
 * Drives a screen that combines waste from source storage units into one target unit, working
 * through a shared CombineViewModel that holds the lists, filters and combine parameters. The
 * constructors that take arguments bind the view model and call ValidateTheParameters, which
 * resolves any preset target unit and zone and then selects the Unit mode. The mode selector
 * switches the source input between batch, unit and zone, resetting filters and lists each time.
 * Source and target inputs set view-model filters and load matching units. combineWaste then runs
 * the combine, shows its messages, optionally prints labels with retries, and resets the view
 * model.
 */
using HazMat.Clients.Portable;
using HazMat.DataObjects;
using HazMat.DataObjects.HelperObjects;
using HazMat.Utils.Helpers;
using MvvmHelpers;
using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace HazMat.Clients.UI.Pages.HazMat
{
    public partial class CombineBasicPage : ContentPage
    {
        /// <summary>
        /// Only the constructors that take arguments assign this; after the parameterless
        /// constructor alone it stays null, and most handlers below dereference it without a check.
        /// </summary>
        private CombineViewModel vm;
        /// <summary>
        /// The list order fixes the selector indexes as 0 Batch, 1 Unit and 2 Zone, and every
        /// SelectedIndex comparison in this page relies on that mapping.
        /// </summary>
        private List<string> buttonItems_SourceUnitMethods = new List<string> { Localize.GetString("Batch"), Localize.GetString("Unit"), Localize.GetString("Zone") };
        /// <summary>
        /// Guards change_UnitIDToMove against re-entry while an awaited filter or alert is still
        /// pending.
        /// </summary>
        private bool validating = false;
        /// <summary>
        /// Holds the trimmed, upper-cased zone or batch last applied as a filter, so choosing the
        /// same one again does not refilter.
        /// </summary>
        private string Last = "";
        private string msg = "";
        /// <summary>
        /// Starts true so the first load is forced; UpdatePage and targetChanged clear it, and
        /// later filter calls then receive false.
        /// </summary>
        private bool forceRefresh = true;
        /// <summary>
        /// Set when the user cancels a mode switch, so the handler call caused by restoring the old
        /// index returns without doing anything.
        /// </summary>
        private bool abortSelection = false;

        /// <summary>
        /// Starts at 1 (Unit), matching the index ValidateTheParameters selects. That first
        /// selection is therefore treated as no change and returns early in change_UnitIDToMove's
        /// sibling handler.
        /// </summary>
        private int LastSelectedMethod = 1;
        private string LastSourceUnitID = "";
        private string LastTarget = "";

        #region Constructor
        public CombineBasicPage()
        {
            InitializeComponent();

            // Device.OnPlatform takes the iOS, Android and Windows Phone values in that order, so
            // only iOS gets a tab icon here.
            Icon = (FileImageSource)Device.OnPlatform<string>("home.png", "", "");
            btnGroup_ByUnitByZoneOrByBatch.Items = buttonItems_SourceUnitMethods;
            // Example: with a screen height of 800, iOS and Android request 600 and the third
            // platform requests the full 800.
            mainLayout.HeightRequest = (App.ScreenHeight - Device.OnPlatform(200, 200, 0));
        }

        public CombineBasicPage(string displayName, List<HZP_MobileMenusAppletDetails> appParams) : this()
        {
            vm = new CombineViewModel(Navigation, appParams);
            this.BindingContext = vm;
            Padding = new Thickness(Device.OnPlatform(10, 10, 10), 20, Device.OnPlatform(10, 10, 10), 5);
            Title = displayName;
            // The Done item starts combineWaste, and its icon is set only on the third platform.
            this.ToolbarItems.Add(new ToolbarItem()
            {
                Text = Localize.GetString("LABEL_Done"),
                Command = new Command(() => combineWaste()),
                Icon = (FileImageSource)Device.OnPlatform<string>("", "", "combine.png")
            });

            // This is async void and is not awaited, so the Focus call below runs before the
            // parameter lookups finish.
            ValidateTheParameters();
            entry_UnitIDToMove.Focus();

        }

        /// <summary>
        /// Reuses a caller's view model without adding a toolbar item, title or initial focus.
        /// </summary>
        public CombineBasicPage(ref CombineViewModel vm) : this()
        {
            this.vm = vm;
            this.BindingContext = vm;
            Padding = new Thickness(Device.OnPlatform(10, 10, 0), 20, Device.OnPlatform(10, 10, 0), 5);

            ValidateTheParameters();
        }
        #endregion constructor

        public void OnResume()
        {
        }

        protected override async void OnAppearing()
        {
            base.OnAppearing();
            // UpdatePage runs first. The 3000 ms wait then delays the refocus, and because the
            // method is async void, OnAppearing's caller is not held up.
            UpdatePage();
            await Task.Delay(3000);
            // if by unit then set focus to unit entry every time
            if (btnGroup_ByUnitByZoneOrByBatch.SelectedIndex == 1)
            {
                entry_UnitIDToMove.Focus();
            }
        }
        private void UpdatePage()
        {
            // Loads everything on the first appearance, and afterwards only while no printers are
            // loaded. forceRefresh is passed before it is cleared, so only the first call forces a
            // reload.
            if ((vm?.Printers?.Count ?? 0) == 0 || forceRefresh)
            {
                vm?.LoadAllCommand?.Execute(forceRefresh);
                forceRefresh = false;
            }
        }

        private async void ValidateTheParameters()
        {
            string UnitIDToMove = vm.combineObject.gsFromStorageUnit;
            var PARAM_StorageUnitToMoveTo = vm.combineObject.gsToStorageUnit;
            // When the preset target cannot be resolved, the target object is cleared rather than
            // kept stale.
            if (PARAM_StorageUnitToMoveTo != null)
                if (!await vm.setToStorageUnitByString(PARAM_StorageUnitToMoveTo))
                    vm.ToStorageUnitObject = null;


            // An unresolvable preset zone only raises an alert; setup continues.
            if (!String.IsNullOrWhiteSpace(vm.combineObject.PARAM_ZoneToMoveEmptySourceUnitsToAfterCombine))
                if (!await vm.set_MoveToZone_ByString(vm.combineObject.PARAM_ZoneToMoveEmptySourceUnitsToAfterCombine))
                {
                    msg = String.Format(Localize.GetString("Combine_Invalid_Param_Zone_To_Move_Source_Units_To"), Environment.NewLine, vm.combineObject.PARAM_ZoneToMoveEmptySourceUnitsToAfterCombine);
                    await DisplayAlert("", msg, Localize.GetString("Ok"));
                }

            btnGroup_ByUnitByZoneOrByBatch.SelectedIndex = 1;
        }
        private async void change_ByUnitByZoneOrByBatch(object s, EventArgs e)
        {
            // Returns both when the call was caused by restoring a cancelled selection and when
            // the same mode is chosen again. abortSelection is reset in either case.
            if (abortSelection || LastSelectedMethod == btnGroup_ByUnitByZoneOrByBatch.SelectedIndex)
            {
                abortSelection = false;
                return;
            }
            // Switching modes discards containers already marked for combining, so the user is
            // asked first when any are marked.
            if (vm.Unit_Counter_ToCombine > 0)
            {
                msg = string.Format(Localize.GetString("Combine_Discard_Selected_Containers"), Environment.NewLine);
                if (!await DisplayAlert("", msg, Localize.GetString("Yes"), Localize.GetString("No")))
                {
                    abortSelection = true;
                    // Restoring the index raises this handler again, and the abortSelection flag
                    // set just above makes that call return at once.
                    btnGroup_ByUnitByZoneOrByBatch.SelectedIndex = LastSelectedMethod;
                    return;
                }
            }

            LastSelectedMethod = btnGroup_ByUnitByZoneOrByBatch.SelectedIndex;
            // Cleared so that the first unit scanned in the new mode is processed even if it
            // matches the previous scan.
            LastSourceUnitID = "";

            //populate necessary
            if (btnGroup_ByUnitByZoneOrByBatch.SelectedIndex == 2)
            {
                vm.PopulateZones(forceRefresh);
                layout_FromZone.IsVisible = true;
                layout_FromUnit.IsVisible = false;
                layout_FromBatch.IsVisible = false;
            }
            else if (btnGroup_ByUnitByZoneOrByBatch.SelectedIndex == 0)
            {
                vm.PopulateBatches(forceRefresh);
                layout_FromZone.IsVisible = false;
                layout_FromUnit.IsVisible = false;
                layout_FromBatch.IsVisible = true;
            }
            else if (btnGroup_ByUnitByZoneOrByBatch.SelectedIndex == 1)
            {
                layout_FromZone.IsVisible = false;
                layout_FromUnit.IsVisible = true;
                layout_FromBatch.IsVisible = false;
                entry_UnitIDToMove.Focus();
            }

            // Clears every filter, selection, list and counter, so results from the previous mode
            // do not carry over.
            Last = "";
            vm.UnitIDToMove = "";
            picker_FromZone.SelectedItem = null;
            picker_FromBatch.SelectedItem = null;
            vm.NoInventoryFound = false;
            vm.Filter = "";
            vm.FilterBy = btnGroup_ByUnitByZoneOrByBatch.SelectedIndex;

            vm.StorageUnits_XRef_Waste.Clear();
            vm.StorageUnits_XRef_Waste_Grouped.Clear();
            vm.StorageUnits_XRef_Waste_GroupedCopy.Clear();

            vm.Unit_Counter = 0;
            vm.Unit_Counter_ToCombine = 0;
            vm.IsBusy = false;

            // Tells subscribers to turn off select-all; the payload is 0.
            MessagingCenter.Send(Globals.App, "ToggleOff_SelectAll", 0);

        }

        /// <summary>
        /// Handles a zone or batch picked or scanned. A null selection clears the filter and still
        /// refilters with it empty. Example: picking zone " z1 " sets Last to "Z1"; picking it
        /// again returns before refiltering. In Unit mode neither branch runs, so the existing
        /// filter is reapplied.
        /// </summary>
        private async void indexchange_SourceZoneOrBatch(object s,QRCodeData qrCode)
        {
            if (btnGroup_ByUnitByZoneOrByBatch.SelectedIndex == 2)
            {
                if (qrCode == null || qrCode.SelectedItem == null)
                {
                    picker_FromZone.SelectedItem = null;
                    Last = "";
                    vm.Filter = "";
                }
                else
                {
                    picker_FromZone.SelectedItem = (HZP_Zone)qrCode.SelectedItem;
                    var z = (HZP_Zone)qrCode.SelectedItem;

                    // Compared in trimmed upper case, so "z1" and " Z1" count as the same zone.
                    if (z.HZ_Zone.Trim().ToUpper() == Last)
                        return;
                    Last = z.HZ_Zone.Trim().ToUpper();
                    vm.Filter = Last;
                }

            }
            else if (btnGroup_ByUnitByZoneOrByBatch.SelectedIndex == 0)
            {
                if (qrCode == null || qrCode.SelectedItem == null)
                {
                    picker_FromBatch.SelectedItem = null;
                    Last = "";
                    vm.Filter = "";
                }
                else
                {
                    picker_FromBatch.SelectedItem = (HZP_Batch_Info)qrCode.SelectedItem;
                    var b = (HZP_Batch_Info)qrCode.SelectedItem;

                    if (b.HZ_BatchNo.Trim().ToUpper() == Last)
                        return;
                    Last = b.HZ_BatchNo.Trim().ToUpper();
                    vm.Filter = Last;
                }

            }
            vm.FilterBy = btnGroup_ByUnitByZoneOrByBatch.SelectedIndex;
            await vm.ExecuteFilterStorageUnits_XRef_Waste_Async(forceRefresh);
            // A new filter result starts with nothing marked for combining, so the counter is
            // zeroed and select-all is turned off.
            vm.Unit_Counter_ToCombine = 0;
            MessagingCenter.Send(Globals.App, "ToggleOff_SelectAll", 0);

        }

        /// <summary>
        /// Processes a unit ID typed or scanned as a source. The handler is detached from Unfocused
        /// while it runs, so clearing the text and refocusing inside it cannot trigger it again;
        /// the finally block always reattaches it and clears the guard, including on the early
        /// returns.
        /// </summary>
        private async void change_UnitIDToMove(object s,QRCodeData qrCode)
        {
            if (validating)
                return;
            try
            {
                validating = true;
                entry_UnitIDToMove.Unfocused -= change_UnitIDToMove;

                // Scans that report an error, and empty input, are ignored.
                if (!String.IsNullOrWhiteSpace(qrCode.ErrorMessage) || String.IsNullOrWhiteSpace(qrCode.OriginalInputValue))
                {
                    return;
                }

                var newInput = qrCode.OriginalInputValue;
                // A decoded UnitID takes priority over the raw input. Example: raw " abc " with no
                // UnitID becomes "ABC".
                if (!String.IsNullOrWhiteSpace(qrCode.UnitID))
                {
                    newInput = qrCode.UnitID;
                }

                newInput = newInput.Trim().ToUpper();

                // The same ID entered twice in a row does not refilter; changing the mode resets
                // this.
                if (newInput == LastSourceUnitID)
                    return;

                entry_UnitIDToMove.Text = newInput;
                LastSourceUnitID = entry_UnitIDToMove.Text;
                vm.Filter = entry_UnitIDToMove.Text;
                vm.FilterBy = btnGroup_ByUnitByZoneOrByBatch.SelectedIndex;
                await vm.ExecuteFilterStorageUnits_XRef_Waste_Async(forceRefresh);


                // After filtering, a shipped date marks the unit as no longer available, and a
                // failed waste-type check marks it as incompatible. Either way the source object
                // is cleared and an alert is shown.
                if (vm.DateTimeShipped != null)
                {
                    // Not selecting Unit Because it is no longer available
                    vm.FromStorageUnitObject = null;
                    msg = string.Format(Localize.GetString("Container_Shipped_On_X"), vm.DateTimeShipped.Value.ToString("dd-MMM-yyyy  HH:mm"));
                    await DisplayAlert("", msg, Localize.GetString("Ok"));
                }
                else if (!vm.CheckWasteType())
                {
                    vm.FromStorageUnitObject = null;
                    await DisplayAlert("", Localize.GetString("Can_not_combine_Quantified_Waste_into_UnQuantifed"), Localize.GetString("Ok"));
                }
                // The entry is cleared after every processed scan, while LastSourceUnitID keeps
                // the value for duplicate detection. The short delay comes before the refocus.
                entry_UnitIDToMove.Text = "";
                await Task.Delay(200);
                entry_UnitIDToMove.Focus();
            }
            finally
            {
                validating = false;
                entry_UnitIDToMove.Unfocused += change_UnitIDToMove;
            }
        }

        /// <summary>
        /// Handles the target unit input with the same error, empty and duplicate rules as the
        /// source handler, but without a re-entry guard.
        /// </summary>
        private async void targetChanged(object s,QRCodeData qrCode)
        {
            if (!String.IsNullOrWhiteSpace(qrCode.ErrorMessage) || String.IsNullOrWhiteSpace(qrCode.OriginalInputValue))
            {
                return;
            }

            var newTarget = qrCode.OriginalInputValue;
            if (!String.IsNullOrWhiteSpace(qrCode.UnitID))
            {
                newTarget = qrCode.UnitID;
            }
            newTarget = newTarget.Trim().ToUpper();

            if (newTarget == LastTarget)
                return;
            moveTo.Text = newTarget;
            LastTarget = moveTo.Text;

            vm.TargetFilter = moveTo.Text;
            // Execute is called without awaiting, so the checks below read the view model state as
            // it stands when Execute returns.
            vm?.LoadTargetTrackingidsCommand?.Execute(forceRefresh);
            forceRefresh = false;

            // A shipped or incompatible target is rejected by clearing the text and the target
            // object and then refocusing the field. LastTarget still holds the rejected ID.
            if (vm.DateTimeShipped != null)
            {
                // Not selecting Unit Because it is no longer available
                moveTo.Text = "";
                vm.ToStorageUnitObject = null;
                msg = string.Format(Localize.GetString("Container_Shipped_On_X"), vm.DateTimeShipped.Value.ToString("dd-MMM-yyyy  HH:mm"));
                await DisplayAlert("", msg, Localize.GetString("Ok"));
                await Task.Delay(200);
                moveTo.Focus();
            }
            else if (!vm.CheckWasteType())
            {
                moveTo.Text = "";
                vm.ToStorageUnitObject = null;
                await DisplayAlert("", Localize.GetString("Can_not_combine_Quantified_Waste_into_UnQuantifed"), Localize.GetString("Ok"));
                await Task.Delay(200);
                moveTo.Focus();
            }

        }

        /// <summary>
        /// Any edit to the target text clears LastTarget, so the same ID can be submitted again,
        /// and it also empties the target filter and list.
        /// </summary>
        private void targetTextChanged(object s, EventArgs e)
        {
            LastTarget = "";
            vm.TargetFilter = "";
            vm.TargetTrackedObjectsGrouped.ReplaceRange(new ObservableRangeCollection<Storage_Xref_Waste>());
        }

        /// <summary>
        /// Checks for a source, a target, and two different units, alerting on the first that
        /// fails. The IsBusy guard comes only after these checks, so repeated taps can still raise
        /// the alerts.
        /// </summary>
        async void combineWaste()
        {
            if (vm.combineObject.FromStorageUnit == null)
            {
                // Display alert
                await DisplayAlert("", "Storage Unit Required", "Ok");
                return;
            }

            if (vm.combineObject.ToStorageUnit == null)
            {
                // Display alert
                await DisplayAlert("", "To Storage Unit Required", "Ok");
                return;
            }

            if (vm.combineObject.FromStorageUnit.HZ_Unit == vm.combineObject.ToStorageUnit.HZ_Unit)
            {
                // Display alert
                await DisplayAlert("", "Target Unit is the same as Source Unit", "Ok");
                return;
            }
            
            if (vm.IsBusy)
                return;

            vm.IsBusy = true;
            var successful = false;

            // Each result is shown in order. A result with Type 0 marks success, and the unit and
            // tracking IDs of the last such result are the ones printed.
            var results = await vm.CombineUnits();
            vm.IsBusy = false;
            var StorageUnit = "";
            var TrackingID = "";    
            if (results.Count > 0)
            {
                foreach (Msg_Action result in results)
                {
                    if (result.Type == 0)
                    {
                        StorageUnit = result.UnitIDs;
                        TrackingID = result.TrackingIDs;
                        successful = true;
                    }
                    // Once a success has been seen, it and every later message get the printing
                    // notice, as long as the platform is not iOS and a printer and a positive
                    // quantity are set.
                    if (successful && (Device.RuntimePlatform != "iOS") && (vm.combineObject.StorageUnitPrinter != null) && vm.combineObject.StorageUnitQty > 0)
                    {
                        // Display alert
                        await DisplayAlert("", string.Format(result.Message + "\nNow going to print labels so ensure printer is powered on."), "Ok");
                    }
                    else
                    {
                        // Display alert
                        await DisplayAlert("", result.Message, "Ok");
                    }
                    await Task.Delay(100);
                }
            }
                
                

                
            // When no result has Type 0, including an empty result list, nothing is reset and the
            // current selections stay for another attempt.
            if (successful)
            {
                //print labels
                if (Device.RuntimePlatform != "iOS")
                {
                    if ((vm.combineObject.StorageUnitPrinter != null) && vm.combineObject.StorageUnitQty > 0)
                    {
                        var PrintSuccess = true;
                        // Repeats printing while it fails and the user answers Yes to the retry
                        // prompt. A successful print or a No answer ends the loop.
                        do
                        {
                            Msg_Action qtyResult = await vm.PrintLabels(StorageUnit, TrackingID);
                            if (qtyResult.Type != 0)
                            {
                                PrintSuccess = await DisplayAlert("", qtyResult.Message + " Retry?", "Yes", "No");
                            }
                            else
                            {
                                PrintSuccess = false;                                
                            }

                            await Task.Delay(100);
                        } while (PrintSuccess);
                        // Clear List of anything that was loaded
                        vm.SyncCreated();
                        // The same reset runs in all three branches: sync, clear lists, zero the
                        // quantity and clear the source, target and both text values.
                        vm.ClearLists();
                        vm.StorageUnitQty = 0;
                        vm.ToStorageUnitObject = null;
                        vm.FromStorageUnitObject = null;
                        vm.UnitIDToMove = "";
                        vm.MoveToText = "";

                    }
                    else
                    {
                        // Clear List of anything that was loaded
                        vm.SyncCreated();
                        // Reached off iOS when there is no printer or the quantity is not
                        // positive, so no labels are printed.
                        vm.ClearLists();
                        vm.StorageUnitQty = 0;
                        vm.ToStorageUnitObject = null;
                        vm.FromStorageUnitObject = null;
                        vm.UnitIDToMove = "";
                        vm.MoveToText = "";
                    }
                }
                else
                {
                    // Clear List of anything that was loaded
                    vm.SyncCreated();
                    // On iOS, label printing is skipped entirely.
                    vm.ClearLists();
                    vm.StorageUnitQty = 0;
                    vm.ToStorageUnitObject = null;
                    vm.FromStorageUnitObject = null;
                    vm.UnitIDToMove = "";
                    vm.MoveToText = "";
                }
            }
            
        }


    }
}
