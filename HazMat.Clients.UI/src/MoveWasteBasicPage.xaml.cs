/*
 * A Xamarin.Forms page where the user picks storage units to move by choosing a source as a batch,
 * a single scanned unit or a zone, then filtering the view model's unit list by that value. When
 * built with a view model it applies settings: the default source mode, and whether the device ID
 * acts as the source or target zone, in which case a matching zone is created in the store if
 * missing. Source handlers set the view model's Filter and FilterBy (the selector index) and run
 * the filter, using Last to skip repeats. Group and unit switches keep each group's IsMovingGroup
 * in step with its units; static Globals flags and the group's changeChildren stop the two
 * handlers from re-triggering each other.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using System.Windows.Input;
using MvvmHelpers;

using Xamarin.Forms;

using HazMat.Clients.Portable;
using HazMat.DataObjects;
using HazMat.DataObjects.HelperObjects;
using HazMat.Utils.Helpers;
using HazMat.DataStore.Abstractions;

namespace HazMat.Clients.UI.Pages.HazMat
{
    public partial class MoveWasteBasicPage : ContentPage
    {

        /// <summary>
        /// Set by the ref constructor; ViewModel falls back to casting BindingContext and caches
        /// the result here, so both refer to the same object once either is set.
        /// </summary>
        MoveWasteViewModel vm;
        /// <summary>
        /// Order matters: index 0 is Batch, 1 is Unit and 2 is Zone, matching every SelectedIndex
        /// check and the FilterBy value sent to the view model.
        /// </summary>
        List<String> BtnOptions;
        /// <summary>
        /// Trimmed, upper-cased value last applied as a filter; handlers compare against it to skip
        /// a repeated scan or pick, and it is cleared whenever the mode or selection resets.
        /// </summary>
        String Last;
        MoveWasteViewModel ViewModel => vm ??= BindingContext as MoveWasteViewModel;

        static bool CollapsedState;
        string msg;
        string deviceZoneID;
        public ICommand SelectedChange { get; set; }
        public ICommand GroupChange { get; set; }

        /// <summary>
        /// Set in OnSelectedChanged to the unit whose untick turned its group's switch off.
        /// </summary>
        private Storage_Xref_Waste lastChanged;
        /// <summary>
        /// Static counter of group-switch events that were not pushed down to units; see
        /// groupSelectedChanged.
        /// </summary>
        static int unitsChanging;

        public MoveWasteBasicPage ()
        {
            BtnOptions = new List<String>() { Localize.GetString("Batch"),
                                              Localize.GetString("Unit"),
                                              Localize.GetString("Zone") };
            Last="";
            msg = "";
            // more than 15 characters breaks the app.
            deviceZoneID = Globals.DeviceID.Length <= 15 ? Globals.DeviceID : Globals.DeviceID.Substring(Globals.DeviceID.Length - 15, 15);
            // Controls are touched only after InitializeComponent. By now deviceZoneID holds the
            // device ID cut to its last 15 characters, so a 20-character ID keeps characters 6 to
            // 20.
            InitializeComponent();

            // Device.OnPlatform takes iOS, Android and Windows Phone values in that order, so only
            // iOS gets the icon.
            this.Icon = (FileImageSource)Device.OnPlatform<string>("home.png", "", "");

            btnGroup.Items = BtnOptions;
            // Side padding is 10 on iOS and Android and 0 on Windows Phone; the page height below
            // is reduced by 200 on the same two platforms.
            Padding = new Thickness(Device.OnPlatform(10, 10, 0), 20, Device.OnPlatform(10, 10, 0), 5); ;
            mainLayout.HeightRequest = App.ScreenHeight - Device.OnPlatform(200, 200, 0);
            // Removing any earlier registration for this message and subscriber first means only
            // the most recently built page's handler runs.
            MessagingCenter.Unsubscribe<Xamarin.Forms.Application, int>(Globals.App, "Move_SetFocus_UnitToMove");
            MessagingCenter.Subscribe<Xamarin.Forms.Application, int>(Globals.App, "Move_SetFocus_UnitToMove", Move_SetFocus_UnitToMove);

        }

        /// <summary>
        /// Puts the cursor back in the unit entry when the message arrives; the int payload is
        /// ignored.
        /// </summary>
        private void Move_SetFocus_UnitToMove(Xamarin.Forms.Application App, int index)
        {
            UnitToMove.Focus();
        }

        /// <summary>
        /// Chains to the parameterless constructor so controls exist before binding.
        /// ValidateTheParameters is async void, so this constructor returns before its awaited
        /// steps finish.
        /// </summary>
        public MoveWasteBasicPage(ref MoveWasteViewModel vm) : this ()
        {
            this.vm = vm;
            
            BindingContext = vm;
            ValidateTheParameters();

        }
        /// <summary>
        /// Maps gsDefaultToUnitOrZone "Z", "U" and "B" to selector indexes 2, 1 and 0; any other
        /// value leaves the selection alone. If the device is set as both source and target zone,
        /// only an alert is shown and neither device-zone setup runs.
        /// </summary>
        async private void ValidateTheParameters()
        {
            if(vm.moveUnits.gsDefaultToUnitOrZone == "Z")
            {
                btnGroup.SelectedIndex = 2;
            }
            else if (vm.moveUnits.gsDefaultToUnitOrZone == "U")
            {
                btnGroup.SelectedIndex = 1;
            }
            else if (vm.moveUnits.gsDefaultToUnitOrZone == "B")
            {
                btnGroup.SelectedIndex = 0;
            }
            if(vm.moveUnits.gbDeviceNameIsFromZone == true && vm.moveUnits.gbDeviceNameIsToZone == true)
            {
                msg = Localize.GetString("Invalid_Parameter_Setup") + Environment.NewLine + Environment.NewLine + Localize.GetString("Source_and_Target_Zone_Cannot_Both_Be_DeviceID");
                await Globals.App.MainPage.DisplayAlert("", msg, Localize.GetString("Ok"));
            }
            else
            {
                // Device-as-source forces Zone mode, hides the selector and every source input,
                // and filters immediately by the device zone with FilterBy 2.
                if (vm.moveUnits.gbDeviceNameIsFromZone == true)
                {
                    btnGroup.SelectedIndex = 2;
                    btnGroup.IsVisible = false;
                    lblDeviceIsSourceZone.IsVisible = true;
                    FromUnitText.IsVisible = false;
                    FromZonePicker.IsVisible = false;
                    FromBatchPicker.IsVisible = false;
                    // Awaited first so a newly created zone is inserted and vm.Zones reloaded
                    // before the view model is pointed at it.
                    await CreateZoneForDeviceIDIfNotExists();
                    vm.setFromZoneByString(this.deviceZoneID);

                    bool isBusy = false;
                    ViewModel.FilterBy = 2;
                    ViewModel.Filter = this.deviceZoneID;
                    await vm.ExecuteFilterStorageUnitsAsync(isBusy);
                }
                else
                {
                    btnGroup.IsVisible = true;
                    lblDeviceIsSourceZone.IsVisible = false;
                }

                // Only reached when at most one device flag is set, so the zone is created here or
                // above, never both.
                if (vm.moveUnits.gbDeviceNameIsToZone == true)
                {
                    pTargetZone.IsVisible = false;
                    lblDeviceIsTargetZone.IsVisible = true;
                    await CreateZoneForDeviceIDIfNotExists();
                    vm.setToZoneByString(this.deviceZoneID);
                }
                else
                {
                    pTargetZone.IsVisible = true;
                    lblDeviceIsTargetZone.IsVisible = false;
                }
                
            }
            // A custom target-zone label replaces the default only when it is neither null nor
            // empty.
            if (vm.moveUnits.gsToZoneLabelText != "" && vm.moveUnits.gsToZoneLabelText != null)
            {
                toZoneLbl.Text = vm.moveUnits.gsToZoneLabelText;
            }
            // Restores the saved previous user into Globals.user; a null saved user leaves the
            // current one unchanged.
            if (vm.moveUnits.gbResetUserOnEntry == true)
            {
                HZT_Users pastUser = Settings.PastUser;
                if (pastUser != null)
                    Globals.user = pastUser;
            }

        }

        /// <summary>
        /// Looks up a zone named deviceZoneID; when none exists it builds an inactive MOBILE zone
        /// for the current user's site, creates the MOBILE zone type and department first if they
        /// are absent, inserts the zone and reloads vm.Zones. Returns true in every case, and
        /// callers do not use the result.
        /// </summary>
        async private Task<bool> CreateZoneForDeviceIDIfNotExists()
        {
            var storeManager = DependencyService.Get<IStoreManager>();

            if ((await storeManager.ZoneStore.GetZoneByString(this.deviceZoneID)).FirstOrDefault() == null)
            {
                var zone = new HZP_Zone()
                {
                    HZ_Site = Globals.user.HZ_Site,
                    HZ_Zone = this.deviceZoneID,
                    HZ_Description = "Mobile Zone (Auto-Gen)",
                    HZ_LocationReqd = "N",
                    HZ_Dept = "MOBILE",
                    HZ_HazOnly = "N",
                    HZ_NonHazOnly = "N",
                    HZ_DefaultDays = 60,
                    HZ_Active = "0",
                    HZ_ZoneType = "MOBILE",
                    HZ_MoveSignoffNeeded = "N",
                    HZ_DestroyUnit_YN = "N",
                    HZ_IsToBeInspected_YN = "N",
                    HZ_InspectionIsMandatory_YN = "N",
                    HZ_InspectUnitQty_YN = "N",
                    HZ_UnitQtyIsMandatory_YN = "N",
                    HZ_ExcludeFromInventory_YN = "N"
                };

                // If the zone type doesn't exist, create it
                if (await storeManager.ZoneTypesStore.GetZoneTypeByName("MOBILE") == null)
                {
                    var zoneType = new HZP_Zone_Types()
                    {
                        HZ_ZoneType = "MOBILE",
                        HZ_Description = "Mobile Zone (Auto-Gen)",
                        HZ_ComplianceZone = "N",
                        HZ_WasherZone = "N",
                        HZ_IsDisposalZone_YN = "N",
                        HZ_DefaultDestroyUnit_YN = "N",
                        HZ_AccumulationZone_YN = "N"
                    };
                    // The zone type and department are inserted before the zone that names them.
                    await storeManager.ZoneTypesStore.InsertAsync(zoneType);
                }

                // If the default department doesn't exist, create it
                if (await storeManager.DepartmentStore.GetDepartmentByName("MOBILE") == null)
                {
                    var defaultDepartment = new HZP_Department()
                    {
                        HZ_Site = Globals.user.HZ_Site,
                        HZ_Dept = "MOBILE",
                        HZ_Description = "Mobile Dept. (Auto-Gen)",
                        HZ_RecoveryTarget = 0
                    };
                    await storeManager.DepartmentStore.InsertAsync(defaultDepartment);
                }

                await storeManager.ZoneStore.InsertAsync(zone);

                // Reloads the zone list so pickers include the new zone.
                vm.Zones.ReplaceRange(await vm.getNonDisposalZones());
            }
            return true;
        }

        /// <summary>
        /// In Unit mode the scan entry is refocused after a 3-second delay; other modes do nothing
        /// extra.
        /// </summary>
        protected override async void OnAppearing()
        {
            base.OnAppearing();

            if (btnGroup.SelectedIndex == 1)
            {
                await Task.Delay(3000);
                this.UnitToMove.Focus();

            }
        }
        /// <summary>
        /// sameZone is always false, so only an empty StorageUnits list sets the filter; a null
        /// ViewModel makes the comparison false and skips it. The filter is set but not executed
        /// here.
        /// </summary>
        void UpdatePage()
        {
            bool sameZone = false;
            if (ViewModel?.StorageUnits?.Count == 0 || sameZone)
            {
                ViewModel.Filter = UnitToMove.Text.Trim().ToUpper();
                ViewModel.FilterBy = btnGroup.SelectedIndex;
            }
        }
        public void OnResume()
        {
            UpdatePage();
        }
        /// <summary>
        /// Unit mode only. Ignores scans with an error or blank input, prefers the parsed UnitID
        /// over the raw input, and normalises it, so "  ab12 " becomes "AB12"; scanning AB12 twice
        /// in a row filters once. After filtering it warns if the unit was shipped or not found,
        /// clears the entry, updates the counter and refocuses after 200 ms.
        /// </summary>
        async void sourceChanged(object s, QRCodeData qrCode)
        {
            if (btnGroup.SelectedIndex == 1)
            {
                if (!string.IsNullOrWhiteSpace(qrCode.ErrorMessage) || string.IsNullOrWhiteSpace(qrCode.OriginalInputValue))
                    return;

                string unitID = qrCode.OriginalInputValue;
                if (!string.IsNullOrWhiteSpace(qrCode.UnitID))
                    unitID = qrCode.UnitID;

                unitID = unitID.Trim().ToUpper();
                if (unitID == Last)
                    return;
                UnitToMove.Text = unitID;
                Last = unitID;
                bool isBusy = false;
                ViewModel.Filter = unitID;
                ViewModel.FilterBy = btnGroup.SelectedIndex;
                await vm.ExecuteFilterStorageUnitsAsync(isBusy);

                if (vm.DateTimeShipped.HasValue)
                {
                    var alertMsg = string.Format(Localize.GetString("Container_Shipped_On_X"), vm.DateTimeShipped.Value.ToString("dd-MMM-yyyy  HH:mm"));
                    await DisplayAlert("", alertMsg, Localize.GetString("Ok"));
                }
                else if (vm.NoSessionsFound == true)
                {
                    await DisplayAlert("", Localize.GetString("Unit_does_not_exist"), Localize.GetString("Ok"));
                }
                UnitToMove.Text = "";
                // The counter shows vm.StorageUnits' count after the filter has run.
                lblUnitCounter.Text = Localize.GetString("Units_Being_Moved") + " " + vm.StorageUnits.Count();
                await Task.Delay(200);
                this.UnitToMove.Focus();

            }
        }
        /// <summary>
        /// In Batch or Zone mode, editing resets Last, the filter and the grouped list; in Unit
        /// mode it does nothing, since scans go through sourceChanged.
        /// </summary>
        private void textChanged(object s,EventArgs e)
        {
            if (btnGroup.SelectedIndex != 1)
            {
                Last = "";
                ViewModel.Filter = "";
                ViewModel.FilterBy = btnGroup.SelectedIndex;
                vm.StorageUnitsGrouped.ReplaceRange(new ObservableRangeCollection<GroupedStorageUnitCollection<string, Storage_Xref_Waste>>());
                this.UnitToMove.Focus();

            }
        }
        
        /// <summary>
        /// Handles picks in Zone (2) and Batch (0) modes and ignores Unit mode. A cleared pick
        /// empties the picker, Last and Filter but still runs the filter with an empty value; a
        /// pick equal to Last returns before filtering.
        /// </summary>
        async void SourceZoneOrBatch_IndexChange(object s, QRCodeData qrCode)
        {
            if (btnGroup.SelectedIndex == 2)
            {
                bool isBusy = false; 
                if (qrCode == null || qrCode.SelectedItem == null)
                {
                    pSourceZone.SelectedItem = null;
                    Last = "";
                    ViewModel.Filter = "";
                }
                else
                {
                    pSourceZone.SelectedItem = (HZP_Zone)qrCode.SelectedItem;
                    HZP_Zone zone = (HZP_Zone)qrCode.SelectedItem;

                    if (zone.HZ_Zone.Trim().ToUpper() == Last)
                        return;
                    Last = zone.HZ_Zone.Trim().ToUpper();
                    ViewModel.Filter = Last;
                }
                ViewModel.FilterBy = btnGroup.SelectedIndex;
                await vm.ExecuteFilterStorageUnitsAsync(isBusy);
            }
            else if (btnGroup.SelectedIndex == 0)
            {
                bool isBusy = false;
                if (qrCode == null || qrCode.SelectedItem == null)
                {
                    pBatchFrom.SelectedItem = null;
                    Last = "";
                    ViewModel.Filter = "";
                }
                else
                {
                    pBatchFrom.SelectedItem = (HZP_Batch_Info)qrCode.SelectedItem;
                    HZP_Batch_Info batch = (HZP_Batch_Info)qrCode.SelectedItem;
                    if (batch.HZ_BatchNo.Trim().ToUpper() == Last)
                        return;
                    Last = batch.HZ_BatchNo.Trim().ToUpper();
                    ViewModel.Filter = Last;
                }
                ViewModel.FilterBy = btnGroup.SelectedIndex;
                await vm.ExecuteFilterStorageUnitsAsync(isBusy);
            }
        }

        /// <summary>
        /// Mirrors the picked target zone into pTargetZone, or clears it when nothing is picked.
        /// </summary>
        private void selectedTargetZoneChange(object s, QRCodeData qrCode)
        {
            if (qrCode == null || qrCode.SelectedItem == null)
            {
                pTargetZone.SelectedItem = (HZP_Zone) null;
                return;
            }
            pTargetZone.SelectedItem = (HZP_Zone)qrCode.SelectedItem;
        }

        /// <summary>
        /// Shows only the input for the chosen mode, then resets Last, both pickers, the filter and
        /// both unit lists so nothing from the previous mode carries over.
        /// </summary>
        void SelectorChange(object s, EventArgs e)
        {
            if (btnGroup.SelectedIndex == 2)
            {
                FromZonePicker.IsVisible = true;
                FromUnitText.IsVisible = false;
                FromBatchPicker.IsVisible = false;
                lblUnitOrBatchOrZone.Text = Localize.GetString("Source_Zone");
            }
            else if (btnGroup.SelectedIndex == 0)
            {
                FromZonePicker.IsVisible = false;
                FromUnitText.IsVisible = false;
                FromBatchPicker.IsVisible = true;
                lblUnitOrBatchOrZone.Text = Localize.GetString("Batch_ID");
            }
            else if (btnGroup.SelectedIndex == 1)
            {
                FromZonePicker.IsVisible = false;
                FromUnitText.IsVisible = true;
                FromBatchPicker.IsVisible = false;
                lblUnitOrBatchOrZone.Text = Localize.GetString("Storage_Unit_ID_Barcode");
                UnitToMove.Focus();
            }
            Last = "";
            vm.UnitToMove = "";
            pSourceZone.SelectedItem = null as HZP_Zone;
            pBatchFrom.SelectedItem = null as HZP_Batch_Info;
            ViewModel.NoSessionsFound = false;
            ViewModel.Filter = "";
            ViewModel.FilterBy = btnGroup.SelectedIndex;
            vm.StorageUnits.ReplaceRange(new ObservableRangeCollection<Storage_Xref_Waste>());
            vm.StorageUnitsGrouped.ReplaceRange(new ObservableRangeCollection<GroupedStorageUnitCollection<string, Storage_Xref_Waste>>());
            vm.IsBusy = false;

        }

        /// <summary>
        /// Sets every group and its units to the Select All state. The Globals flags are lowered
        /// first so groupSelectedChanged and OnSelectedChanged return at once while values change
        /// in code, and are raised again at the end.
        /// </summary>
        void SelectAllChange(object s, EventArgs e)
        {
            
            vm.IsBusy = true;
            Switch switch_Select_All = (Switch)s;
            Globals.canTriggerChildren = false;
            Globals.canTriggerParent = false;
            Globals.updateCount = false;

            foreach (GroupedStorageUnitCollection<string, Storage_Xref_Waste> g in vm.StorageUnitsGrouped)
            {
                if (g.IsMovingGroup != switch_Select_All.IsToggled)
                {
                    // Leaves the group in the changeChildren state that groupSelectedChanged needs
                    // to push a later user toggle down to its units.
                    g.changeChildren = true;
                    g.IsMovingGroup = switch_Select_All.IsToggled;
                    Globals.canTriggerChildren = false;
                    Globals.canTriggerParent = false;
                    // An empty visible group takes its units from StorageUnitsGroupedCopy under
                    // the same key.
                    foreach (Storage_Xref_Waste u in (g.Count == 0 ? vm.StorageUnitsGroupedCopy.Where(c => c.Key == g.Key).FirstOrDefault() : g))
                    {
                        if (u.IsMoving != switch_Select_All.IsToggled)
                            u.IsMoving = switch_Select_All.IsToggled;
                    }
                }
            }
            Globals.canTriggerParent = true;
            Globals.canTriggerChildren = true;
            Globals.updateCount = true;
            vm.IsBusy = false;

        }



        /// <summary>
        /// When changeChildren is false the toggle came from OnSelectedChanged syncing the group,
        /// so units are left alone; after 1 such event on iOS or Android, or 2 on Windows Phone,
        /// the counter resets and changeChildren returns to true. Otherwise every unit in the group
        /// is set to the switch state.
        /// </summary>
        void groupSelectedChanged(object s, EventArgs e)
        {
            if (!Globals.canTriggerParent)
                return;  
            vm.IsBusy = true;
            Switch swi = (Switch)s;

            GroupedStorageUnitCollection<string, Storage_Xref_Waste> groupChanged = (GroupedStorageUnitCollection<string, Storage_Xref_Waste>)swi.BindingContext;
            if (groupChanged == null)
            {
                vm.IsBusy = false;
                return;
            }
            if (!groupChanged.changeChildren)
            {
                unitsChanging++;
                if (unitsChanging >= Device.OnPlatform(1, 1, 2))
                {
                    unitsChanging = 0;
                    groupChanged.changeChildren = true;
                }
                vm.IsBusy = false;
                return;
            }
            // Relies on the template layout: the switch sits in a StackLayout inside a Grid whose
            // second child is the group's label; changing the template breaks these casts.
            Grid parent = (Grid)((StackLayout)swi.Parent).Parent;

            Label groupLabel = (Label)parent.Children[1];
            GroupedStorageUnitCollection<string, Storage_Xref_Waste> itemsMatching = vm.StorageUnitsGrouped.Where(g => g.Key == groupLabel.Text).FirstOrDefault() ;

            // Falls back to the stored copy when the visible group is missing or empty.
            if (itemsMatching == null || itemsMatching.Count() == 0)
            {
                itemsMatching = vm.StorageUnitsGroupedCopy.Where(g => g.Key == groupLabel.Text).FirstOrDefault();
            }
            foreach (Storage_Xref_Waste u in itemsMatching)
            {
                if (u.IsMoving != swi.IsToggled)
                {
                    u.UpdateParent = false;
                    u.IsMoving = swi.IsToggled;
                }
            }
            vm.IsBusy = false;
        }

        /// <summary>
        /// Finds the unit's group key: "No Last Waste" when HZ_Waste is null or empty, otherwise
        /// description plus waste in brackets, such as "Solvent (W01)". The visible group is used
        /// unless it is missing or empty, in which case the copy is used.
        /// </summary>
        void OnSelectedChanged(object s, EventArgs e)
        {
            if (!Globals.canTriggerChildren)
                return;
            vm.IsBusy = true;
            Switch check = (Switch)s;
            if (check.BindingContext == null)
                return;
            Storage_Xref_Waste unit = (Storage_Xref_Waste)check.BindingContext;
            
            GroupedStorageUnitCollection<string,Storage_Xref_Waste> item = null ;
            
            if (unit.HZ_Waste == "" || unit.HZ_Waste == null)
            {
                GroupedStorageUnitCollection<string, Storage_Xref_Waste> lastWastes = vm.StorageUnitsGrouped.Where(g => g.Key == "No Last Waste").FirstOrDefault();
                if (lastWastes == null || lastWastes.Count == 0)
                {
                    item = vm.StorageUnitsGroupedCopy.Where(g => g.Key == "No Last Waste").FirstOrDefault();
                }
                else
                {
                    item = lastWastes;
                }
            }
            else
            {
                GroupedStorageUnitCollection<string, Storage_Xref_Waste> unitDescriptions = vm.StorageUnitsGrouped.Where(g => g.Key == unit.HZ_Description + " (" + unit.HZ_Waste + ")").FirstOrDefault();
                if (unitDescriptions == null || unitDescriptions.Count == 0)
                {
                    item = vm.StorageUnitsGroupedCopy.Where(g => g.Key == unit.HZ_Description + " (" + unit.HZ_Waste + ")").FirstOrDefault();
                }
                else
                {
                    item = unitDescriptions;
                }
            }
            
            // With 3 units all moving, the group switch turns on; unticking one leaves 2 of 3 and
            // turns it off. changeChildren is cleared first so groupSelectedChanged leaves the
            // other two units ticked.
            if (item.Where(u => u.IsMoving == true).ToList().Count == item.Count)
            {
                if (!item.IsMovingGroup)
                {
                    item.changeChildren = false;
                    item.IsMovingGroup = true;
                }
            }
            else
            {
                if (item.IsMovingGroup)
                {
                    item.changeChildren = false;
                    lastChanged = unit;
                    item.IsMovingGroup = false;
                }
            }
            vm.IsBusy = false;
        }
    }
}
