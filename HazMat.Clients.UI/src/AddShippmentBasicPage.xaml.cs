/*
 * Drives a page for adding storage units to a shipment. A scanned or chosen shipment ID loads
 * units, and a three-way selector (batch, unit, zone) decides which source input filters the view
 * model's unit lists. Switches mark single units or whole groups as moving. Scan handlers
 * normalize input to trimmed upper case and compare it with the last accepted value in Last, so a
 * repeated scan is dropped until SelectorChange or textChanged clears it. Group and unit switch
 * handlers keep each other in step through the Globals flags and each group's changeChildren flag.
 * Collapsing a group moves its units into the same-keyed group of a "Copy" collection and empties
 * the shown one; expanding adds them back, which is why several handlers fall back to the copy
 * when a shown group is empty.
 */
using System;
using System.Linq;
using System.Windows.Input;
using System.Collections.Generic;
using HazMat.Clients.Portable;
using Xamarin.Forms;
using HazMat.Utils.Helpers;
using HazMat.DataObjects;
using HazMat.DataObjects.HelperObjects;
using System.Threading.Tasks;
using MvvmHelpers;
using Syncfusion.SfAutoComplete.XForms;
using Syncfusion.SfComboBox.XForms;

namespace HazMat.Clients.UI.Pages.HazMat
{
    public partial class AddShippmentBasicPage : ContentPage
    {
        AddShipmentViewModel vm;
        /// <summary>
        /// Lazily caches BindingContext cast to the view model; it is null if the context is
        /// another type, and once vm is set the context is not read again.
        /// </summary>
        AddShipmentViewModel ViewModel => vm ?? (vm = BindingContext as AddShipmentViewModel);
        public ICommand SelectedChange { get; set; }
        public ICommand GroupChange { get; set; }
        /// <summary>
        /// Static, so every instance of the page shares it and a new page starts in whatever state
        /// the last one left; false means expanded, so the first Collapse All press collapses.
        /// </summary>
        static bool CollapsedState;
        /// <summary>
        /// True only until the first shipment ID change on this page instance; that first call asks
        /// ExecutePopulateStorageUnitsAsync to sync, later calls do not.
        /// </summary>
        bool NeedsSync = true;
        static bool ToAddCollapsedState;
        Storage_Xref_Waste lastChanged;
        /// <summary>
        /// Static count of group switch events skipped in groupSelectedChanged; the threshold there
        /// is 1 on iOS and Android and 2 on Windows Phone.
        /// </summary>
        static int unitsChanging;
        /// <summary>
        /// Order matters: every handler reads btnGroup.SelectedIndex as 0 = batch, 1 = unit, 2 =
        /// zone.
        /// </summary>
        List<String> BtnOptions = new List<String>() { Localize.GetString("Batch"), Localize.GetString("Unit"), Localize.GetString("Zone") };
        string Last = "";//String to trigger out oncomlete events if the scanner types too fast and triggers multiple events. This case being a duplicate.
        string msg = "";//String to bring a message to the user if needed.
        public AddShippmentBasicPage()
        {
            InitializeComponent();
            Icon = (FileImageSource)Device.OnPlatform("home.png", "", "");
            // Device.OnPlatform takes iOS, Android, Windows Phone values in that order, so 200 is
            // taken off the screen height on iOS and Android and nothing on Windows Phone.
            mainLayout.HeightRequest = App.ScreenHeight - Device.OnPlatform(200, 200, 0);
        }
		/// <summary>
		/// Stores and binds the given view model before anything reads ViewModel, fills the
		/// selector, then starts the async shipment lookup and delayed focus without waiting for
		/// either.
		/// </summary>
		public AddShippmentBasicPage(ref AddShipmentViewModel vm) : this() 
		{
			this.vm = vm;
			BindingContext = vm;
            Padding = new Thickness(Device.OnPlatform(10, 10, 0), 20, Device.OnPlatform(10, 10, 0), 5);
            btnGroup.Items = BtnOptions;
            ValidateTheParameters();
            FocusFirst(Globals.App);
            // MessagingCenter keys subscriptions on subscriber and message, and the subscriber
            // here is always Globals.App, so unsubscribing first leaves a single FOCUSMAIN handler
            // even when another page instance subscribed earlier.
            MessagingCenter.Unsubscribe<Application>(Globals.App, "FOCUSMAIN");
            MessagingCenter.Subscribe<Application>(Globals.App, "FOCUSMAIN", FocusFirst, null);
        }

        /// <summary>
        /// async void: the caller returns at once, and the shipment ID field gets focus two seconds
        /// later.
        /// </summary>
        private async void FocusFirst(Application app)
        {
            await Task.Delay(2000);
            pShipmentID.Focus();
        }

        /// <summary>
        /// Runs only when the shipment object already carries an ID; the constructor does not wait
        /// for setShippingIDByString to finish.
        /// </summary>
        private async void ValidateTheParameters()
        {
            if (vm.shipmentObject.gsSHIPPINGID != null)
            {
                await vm.setShippingIDByString(vm.shipmentObject.gsSHIPPINGID);
            }
        }

        protected override void OnAppearing()
        {
            base.OnAppearing();
        }
        private void UpdatePage()
        {
            bool Filtering = false;
            // ViewModel?.StorageUnitsOnShipment?.Count is null when either part is null, and null
            // == 0 is false, so the filter is only copied when the list exists and is empty.
            if (ViewModel?.StorageUnitsOnShipment?.Count == 0 || Filtering)
            {
                ViewModel.Filter = moveFrom.Text.Trim().ToUpper();
                ViewModel.FilterBy = btnGroup.SelectedIndex;
            }
        }

        public void OnResume()
        {
        }

        /// <summary>
        /// Mirrors the scanned or chosen shipment into the picker, or clears it for a null result,
        /// then repopulates units; NeedsSync is cleared after the await, so only the first call
        /// requests a sync.
        /// </summary>
        private async void shipmentIDChange(Object s, QRCodeData qrCode)
        {
            if (qrCode == null || qrCode.SelectedItem == null)
            {
                pShipmentID.SelectedItem = null;
            }
            else
            {
                pShipmentID.SelectedItem = (HZP_ShippingIDs)(qrCode.SelectedItem);
            }
            await vm.ExecutePopulateStorageUnitsAsync(NeedsSync);
            NeedsSync = false;
        }

        private async void sourceChanged(Object s, QRCodeData qrCode)
        {//When moving from a location by Unit
            // Only acts in Unit mode; batch and zone input is handled by selectedMoveFromChange.
            if (btnGroup.SelectedIndex == 1)
            {
                if (!string.IsNullOrWhiteSpace(qrCode.ErrorMessage) || string.IsNullOrWhiteSpace(qrCode.OriginalInputValue))
                {
                    return;//Bad input
                }
                string input = qrCode.OriginalInputValue;
                // A parsed UnitID wins over the raw scanned text.
                if (!string.IsNullOrWhiteSpace(qrCode.UnitID))
                {
                    input = qrCode.UnitID;
                }
                input = input.Trim().ToUpper();
                // Example: scanning " ab12" and then "AB12 " both become "AB12", so the second
                // call returns here. In Unit mode the value stays blocked until SelectorChange
                // clears Last, because textChanged only clears it in the other modes.
                if (input == Last)
                { //if the selected item in the entry is the last item we are checking against falsely fire this will make it so we do not fire it. 
                    return;
                }
                // Last is set from the entry text right after writing it, so it holds the
                // normalized ID that the next scan is compared with.
                moveFrom.Text = input;
                Last = moveFrom.Text;
                {
                    bool Filtering = false;
                    {
                        ViewModel.Filter = moveFrom.Text;
                        ViewModel.FilterBy = btnGroup.SelectedIndex;
                        {
                            // After filtering, the view model exposes DateTimeShipped,
                            // UnitsShippingID and NoSessionsFound; the checks below read them in
                            // that priority, so at most one alert is shown per scan.
                            await vm.ExecuteFilterStorageUnitsAsync(Filtering);
                        }
                        if (vm.DateTimeShipped != null)
                        {//if the unit has been shipped before.
                            // Formats the date as two-digit day, abbreviated month name and
                            // four-digit year, then two spaces and 24-hour time.
                            msg = string.Format(Localize.GetString("Container_Shipped_On_X"), ((DateTime)vm.DateTimeShipped).ToString("dd-MMM-yyyy  HH:mm"));
                            await DisplayAlert("", msg, Localize.GetString("Ok"));
                        }
                        else if(vm.UnitsShippingID != String.Empty && !String.IsNullOrWhiteSpace(vm.UnitsShippingID))
                        {//if the unit has been shipped before but the date returnd null for some reason.
                            // Picks the message by comparing the unit's shipping ID with the
                            // shipment currently selected on this page.
                            if (vm.ShippingIDsObject!=null && vm.ShippingIDsObject.HZ_ShippingID == vm.UnitsShippingID)
                            {
                                msg = Localize.GetString("Container_Belongs_To_This_Shipment");
                            }
                            else
                            {
                                msg = string.Format(Localize.GetString("Container_Belongs_To_Shipment_X"), vm.UnitsShippingID);
                            }
                                await DisplayAlert("", msg, Localize.GetString("Ok"));
                        }
                        else if (vm.NoSessionsFound)
                        {//IF this unit is not found.
                            await DisplayAlert("", Localize.GetString("Unit_does_not_exist"), Localize.GetString("Ok"));
                        }
                    }
                }

                // Counts StorageUnitsToAdd after the filter ran, so the label includes a unit
                // added by this scan.
                lblUnitCounter.Text = Localize.GetString("Units_Being_Added") + " " + vm.StorageUnitsToAdd.Count();
                // The entry is cleared for the next scan, while Last still holds this ID for the
                // duplicate check.
                moveFrom.Text = "";
                // Waits 200 ms before refocusing so the cleared entry takes the next scan.
                await Task.Delay(200);
                moveFrom.Focus();
            }
        }

        /// <summary>
        /// In Unit mode this does nothing; in batch or zone mode it clears Last and the filter and
        /// empties the grouped on-shipment list by replacing it with an empty collection.
        /// </summary>
        void textChanged(Object s, EventArgs e)
        {//Because we have the hidden entrys that sit next to the auto complete entries this gets fired.
            if (btnGroup.SelectedIndex != 1)
            {
                Last = "";
                ViewModel.Filter = ""; //"" is the string that calls it to just pull all of them with no filters applied.
                ViewModel.FilterBy = btnGroup.SelectedIndex;
                vm.StorageUnitsOnShipmentGrouped.ReplaceRange(new ObservableRangeCollection<GroupedStorageUnitCollection<String, Storage_Xref_Waste>>());
            }
        }

        /// <summary>
        /// Handles zone (index 2) and batch (index 0) picks. A null result clears the picker, Last
        /// and the filter but still runs the filter, which with "" brings back all units.
        /// </summary>
        private async void selectedMoveFromChange(Object s, QRCodeData qrCode)
        {
            if (btnGroup.SelectedIndex == 2)
            {//BY Zone
                bool Filtering = false;
                if (qrCode == null || qrCode.SelectedItem == null)
                {
                    pMoveFrom.SelectedItem = null;
                    Last = "";
                    ViewModel.Filter = "";
                }
                else
                {//If a zone was selected from anywhere that was not the hidden entry pickers.
                    pMoveFrom.SelectedItem = (HZP_Zone)(qrCode.SelectedItem);
                    HZP_Zone temp = (HZP_Zone)(qrCode.SelectedItem);
                    // Same duplicate guard as in Unit mode, with the trimmed upper-case zone name
                    // as the key.
                    if (temp.HZ_Zone.Trim().ToUpper() == Last)
                    { //If the selected zone is the same as the last one selected only used when the scanner is scanning and we have duplicate boxes coming in.
                        return;
                    }
                    Last = temp.HZ_Zone.Trim().ToUpper();
                    ViewModel.Filter = Last;//Set the Picker text for if the user changes tabs and comes back
                }
                ViewModel.FilterBy = btnGroup.SelectedIndex;//Set the filter by type
                await vm.ExecuteFilterStorageUnitsAsync(Filtering);//Guaenteed to filter the list.
            }
            else if (btnGroup.SelectedIndex == 0)
            {//By batchno
                bool Filtering = false;
                if (qrCode == null || qrCode.SelectedItem == null)
                {
                    pBatchFrom.SelectedItem = null;
                    Last = "";
                    ViewModel.Filter = "";
                }
                else
                {//If a batch was selected from anywhere that was not the hidden entry pickers.
                    pBatchFrom.SelectedItem = (HZP_Batch_Info)(qrCode.SelectedItem);
                    HZP_Batch_Info temp = (HZP_Batch_Info)(qrCode.SelectedItem);
                    // Same guard for batches, keyed on the trimmed upper-case batch number.
                    if (temp.HZ_BatchNo.Trim().ToUpper() == Last)
                    { //If the selected batch is the same as the last one selected only used when the scanner is scanning and we have duplicate boxes coming in.
                        return;
                    }
                    Last = temp.HZ_BatchNo.Trim().ToUpper();
                    ViewModel.Filter = Last;//Set the Picker text for if the user changes tabs and comes back
                }
                ViewModel.FilterBy = btnGroup.SelectedIndex;//Set the filter by type
                await vm.ExecuteFilterStorageUnitsAsync(Filtering);//Guaenteed to filter the list.
            }
        }

        /// <summary>
        /// Shows only the input control for the chosen mode, then resets the shared filter state so
        /// a value from the previous mode is not reused.
        /// </summary>
        void SelectorChange(Object s, EventArgs e)
        {
            if (btnGroup.SelectedIndex == 2)
            {//Filtered by zones.
                FromZonePicker.IsVisible = true;
                FromUnitText.IsVisible = false;
                FromBatchPicker.IsVisible = false;
				lblFromZone.Text = Localize.GetString("Source_Zone");
            }else if (btnGroup.SelectedIndex == 0)
            {//Filtered by Batches
                FromZonePicker.IsVisible = false;
                FromUnitText.IsVisible = false;
                FromBatchPicker.IsVisible = true;
                lblFromZone.Text = Localize.GetString("Batch_ID");
            }
            else if(btnGroup.SelectedIndex == 1)
            {//Filtered by unitIDs.
                FromZonePicker.IsVisible = false;
                FromUnitText.IsVisible = true;
                FromBatchPicker.IsVisible = false;
				lblFromZone.Text = Localize.GetString("Storage_Unit_ID_Barcode");
			}
            Last = "";
            // -1 clears both pickers' selection, so the next pick of the same zone or batch raises
            // a change again.
            pMoveFrom.SelectedIndex = -1;
            pBatchFrom.SelectedIndex = -1;
            ViewModel.NoSessionsFound = false;
            ViewModel.Filter = "";
            ViewModel.FilterBy = btnGroup.SelectedIndex;
            // Clears the busy state here even though this handler never sets it.
            vm.IsBusy = false;
        }

        /// <summary>
        /// Sets every group and unit in the to-add list to the master switch's value. Groups
        /// already at that value are skipped along with their units.
        /// </summary>
        void SelectAllChange(Object s, EventArgs e)
        {
            vm.IsBusy = true;
            Switch sender = (Switch)s;
            // Both flags off make groupSelectedChanged and OnSelectedChanged return at once, so
            // the changes made here do not cascade back.
            Globals.canTriggerChildren = false;
            Globals.canTriggerParent = false;
            Globals.updateCount = false;//Don't change the labels while updating states.
            foreach (GroupedStorageUnitCollection<String, Storage_Xref_Waste> group in vm.StorageUnitsToAddGrouped)
            {
                if (group.IsMovingGroup != sender.IsToggled)
                {
                    // changeChildren is set before IsMovingGroup so the group is armed to pass
                    // changes to its units later. The handler itself is blocked by
                    // canTriggerParent while this loop runs.
                    group.changeChildren = true;
                    group.IsMovingGroup = sender.IsToggled;
                    Globals.canTriggerChildren = false;
                    Globals.canTriggerParent = false;
                    // A collapsed group is empty in the shown list; its units live in the copy.
                    GroupedStorageUnitCollection<String, Storage_Xref_Waste> units = group;
                    if (group.Count() == 0)
                    {
                        // Falls back to the shown group when the copy has no group with this key.
                        units = vm.StorageUnitsToAddGroupedCopy.Where(g => g.Key == group.Key).FirstOrDefault() ?? group;
                    }
                    foreach (Storage_Xref_Waste unit in units)
                    {
                        if (unit.IsMoving != sender.IsToggled)
                        {
                            unit.IsMoving = sender.IsToggled;
                        }
                    }
                }
            }
            // The flags come back only after all groups are done, so no handler runs on a
            // half-updated list.
            Globals.canTriggerParent = true;
            Globals.canTriggerChildren = true;
            Globals.updateCount = true;
            vm.IsBusy = false;
        }

        /// <summary>
        /// Runs when a group switch toggles and pushes the new value to every unit in that group.
        /// </summary>
        void groupSelectedChanged(Object s, EventArgs e)
        {
            if (!Globals.canTriggerParent) { return; }
            vm.IsBusy = true;
            Switch sender = (Switch)s;
            GroupedStorageUnitCollection<String, Storage_Xref_Waste> group = (GroupedStorageUnitCollection<String, Storage_Xref_Waste>)sender.BindingContext;
            if (group == null)
            {
                vm.IsBusy = false;
                return;
            }
            // changeChildren is false when OnSelectedChanged set the group switch from code. That
            // toggle is counted and not passed to the units. Once the count reaches the platform
            // threshold, the counter resets and the group is re-armed. Example on Android: the
            // first skipped event sets changeChildren back to true.
            if (!group.changeChildren)
            {
                unitsChanging++;
                if (unitsChanging >= Device.OnPlatform(1, 1, 2)) {
                    unitsChanging = 0;
                    group.changeChildren = true;
                }
                vm.IsBusy = false;
                return;
            }
            // Finds the group key by walking the visual tree: the switch's parent StackLayout sits
            // in a Grid whose second child is the label holding the group key. Changing that
            // layout in XAML changes what is found here.
            Grid TopGridForUnitRow = (Grid)((StackLayout)sender.Parent).Parent;
            Label groupLabel = (Label)TopGridForUnitRow.Children[1];
            GroupedStorageUnitCollection<String, Storage_Xref_Waste> groupList = vm.StorageUnitsToAddGrouped.Where(g => g.Key == groupLabel.Text).FirstOrDefault();
            // A collapsed group is empty in the shown list, so its units are read from the copy.
            if (groupList.Count() == 0)
            {
                groupList = vm.StorageUnitsToAddGroupedCopy.Where(g => g.Key == groupLabel.Text).FirstOrDefault();
            }
            foreach (Storage_Xref_Waste unit in groupList)
            {
                if (unit.IsMoving != sender.IsToggled)
                {
                    // UpdateParent is cleared before IsMoving changes, and only on units whose
                    // value actually differs.
                    unit.UpdateParent = false;
                    unit.IsMoving = sender.IsToggled;
                }
            }
            vm.IsBusy = false;
        }

        /// <summary>
        /// Runs when a single unit's switch toggles and brings its group switch in line with its
        /// units.
        /// </summary>
        void OnSelectedChanged(Object s, EventArgs e)
        {
            if (!Globals.canTriggerChildren) { return; }
            vm.IsBusy = true;
            Switch sender = (Switch)s;
            if (sender.BindingContext == null) { vm.IsBusy = false; return; }
            Storage_Xref_Waste unit = (Storage_Xref_Waste)sender.BindingContext;
            GroupedStorageUnitCollection<String, Storage_Xref_Waste> last = null;
            // The group key is "No Last Waste" when HZ_Waste is null or empty; otherwise it is
            // description plus waste in brackets, for example "Solvent (W1)".
            if (unit.HZ_Waste == "" || unit.HZ_Waste == null)
            {
                GroupedStorageUnitCollection<String, Storage_Xref_Waste> temp = vm.StorageUnitsToAddGrouped.Where(g => g.Key == "No Last Waste").FirstOrDefault();
                if (temp.Count == 0)
                {
                    last = vm.StorageUnitsToAddGroupedCopy.Where(g => g.Key == "No Last Waste").FirstOrDefault();
                }
                else
                {
                    last = temp;
                }
            }
            else
            {
                GroupedStorageUnitCollection<String, Storage_Xref_Waste> temp = vm.StorageUnitsToAddGrouped.Where(g => g.Key == unit.HZ_Description + " (" + unit.HZ_Waste + ")").FirstOrDefault();
                if (temp.Count == 0)
                {
                    last = vm.StorageUnitsToAddGroupedCopy.Where(g => g.Key == unit.HZ_Description + " (" + unit.HZ_Waste + ")").FirstOrDefault();
                }
                else
                {
                    last = temp;
                }
            }
            // Example: three units all moving turns the group on; switching one off leaves two of
            // three, which turns the group off without touching the other two. An empty group
            // counts as all moving, since 0 equals 0.
            if (last.Where(u => u.IsMoving == true).ToList().Count() == last.Count())
            {
                if (!last.IsMovingGroup)
                {
                    // changeChildren goes false before the group value changes, so the group
                    // handler this toggle raises does not push the value back down to the units.
                    last.changeChildren = false;
                    last.IsMovingGroup = true;
                }
            }
            else
            {
                if (last.IsMovingGroup)
                {
                    last.changeChildren = false;
                    lastChanged = unit;
                    last.IsMovingGroup = false;
                }
            }
            vm.IsBusy = false;
        }

        /// <summary>
        /// Toggles every on-shipment group between shown and collapsed, using the static
        /// CollapsedState shared by all pages.
        /// </summary>
        void allGroupVisibilityChange(Object s, EventArgs e)
        {
            Button sender = (Button)s;
            vm.IsBusy = true;
            if (CollapsedState)
            {//Expand the Units
                sender.Text = Localize.GetString("Collapse_All");
                foreach (GroupedStorageUnitCollection<String, Storage_Xref_Waste> group in vm.StorageUnitsOnShipmentGrouped)
                {
                    group.StateIcon = "expandedicon.png";
                    // Only empty groups are refilled from the copy, so a group already expanded on
                    // its own does not get its units twice.
                    if (group.Count() == 0)
                    {//Get the group from the copy and add it to the grouped one.
                        foreach (Storage_Xref_Waste unit in vm.StorageUnitsOnShipmentGroupedCopy.Where(g => g.Key == group.Key).FirstOrDefault())
                        {
                            group.Add(unit);
                        }
                    }
                }
            }
            else if (!CollapsedState)
            {//Collapse the units
                sender.Text = Localize.GetString("Expand_All");
                foreach (GroupedStorageUnitCollection<String, Storage_Xref_Waste> group in vm.StorageUnitsOnShipmentGrouped)
                {
                    group.StateIcon = "collapsedicon.png";
                    if (group.Count() > 0)
                    {
                        GroupedStorageUnitCollection<String, Storage_Xref_Waste> temp = vm.StorageUnitsOnShipmentGroupedCopy.Where((GroupedStorageUnitCollection<String, Storage_Xref_Waste> g) => { return g.Key == group.Key; }).FirstOrDefault();
                        // The copy group is cleared and refilled from the shown group before the
                        // shown group is cleared; the other order would lose the units.
                        temp.Clear();
                        temp.AddRange(group);
                        group.Clear();
                    }
                }
            }
            // Flipped after the loop, so the next press does the opposite.
            CollapsedState = !CollapsedState;
            vm.IsBusy = false;
        }

        /// <summary>
        /// Same collapse and expand toggle as allGroupVisibilityChange, but for the units to be
        /// added, with its own static ToAddCollapsedState.
        /// </summary>
        void allToAddGroupVisibilityChange(Object s, EventArgs e)
        {
            Button sender = (Button)s;
            vm.IsBusy = true;
            if (ToAddCollapsedState)
            {//Expand the Units
                sender.Text = Localize.GetString("Collapse_All");
                foreach (GroupedStorageUnitCollection<String, Storage_Xref_Waste> group in vm.StorageUnitsToAddGrouped)
                {
                    group.StateIcon = "expandedicon.png";
                    if (group.Count() == 0)
                    {//Get the group from the copy and add it to the grouped one.
                        foreach (Storage_Xref_Waste unit in vm.StorageUnitsToAddGroupedCopy.Where(g => g.Key == group.Key).FirstOrDefault())
                        {
                            group.Add(unit);
                        }
                    }
                }
            }
            else if (!ToAddCollapsedState)
            {//Collapse the units
                sender.Text = Localize.GetString("Expand_All");
                foreach (GroupedStorageUnitCollection<String, Storage_Xref_Waste> group in vm.StorageUnitsToAddGrouped)
                {
                    group.StateIcon = "collapsedicon.png";
                    if (group.Count() > 0)
                    {
                        GroupedStorageUnitCollection<String, Storage_Xref_Waste> temp = vm.StorageUnitsToAddGroupedCopy.Where( (GroupedStorageUnitCollection<String, Storage_Xref_Waste> g) => { return g.Key == group.Key; }).FirstOrDefault();
                        temp.Clear();
                        temp.AddRange(group);
                        group.Clear();
                    }
                }
            }
            ToAddCollapsedState = !ToAddCollapsedState;
            vm.IsBusy = false;
        }

        /// <summary>
        /// Toggles one on-shipment group. The sender is a StackLayout whose first child is a Grid,
        /// and that Grid's second child is the label with the group key. The first group with that
        /// key is used.
        /// </summary>
        void groupVisibilityChange(Object s, EventArgs e)
        {
            vm.IsBusy = true;
            Grid TopGrid = (Grid)((StackLayout)s).Children[0];
            Label groupLabel = (Label)TopGrid.Children[1];
            List<GroupedStorageUnitCollection<String, Storage_Xref_Waste>> group = vm.StorageUnitsOnShipmentGrouped.Where(g => g.Key == groupLabel.Text).ToList();
            // A group with shown units collapses into the copy; an empty one is refilled from the
            // copy and marked expanded.
            if (group[0].Count() != 0)
            {
                group[0].StateIcon = "collapsedicon.png";
                List<GroupedStorageUnitCollection<String, Storage_Xref_Waste>> temp = vm.StorageUnitsOnShipmentGroupedCopy.Where(g => g.Key == groupLabel.Text).ToList();
                temp[0].Clear();
                temp[0].AddRange(group[0]);
                group[0].Clear();
            }
            else if(group[0].Count() == 0)
            {
                group[0].StateIcon = "expandedicon.png";
                foreach (Storage_Xref_Waste unit in vm.StorageUnitsOnShipmentGroupedCopy.Where(g => g.Key == groupLabel.Text).ToList()[0])
                {
                    group[0].Add(unit);
                }
            }
            vm.IsBusy = false;
        }

        /// <summary>
        /// Same single-group toggle as groupVisibilityChange, for the to-add list and its copy.
        /// </summary>
        void toAddGroupVisibilityChange(Object s, EventArgs e)
        {
            vm.IsBusy = true;
            Grid TopGrid = (Grid)((StackLayout)s).Children[0];
            Label groupLabel = (Label)TopGrid.Children[1];
            List<GroupedStorageUnitCollection<String, Storage_Xref_Waste>> group = vm.StorageUnitsToAddGrouped.Where(g => g.Key == groupLabel.Text).ToList();
            // The shown count decides the direction, in the same way as for the on-shipment
            // groups.
            if (group[0].Count() != 0)
            {
                group[0].StateIcon = "collapsedicon.png";
                List<GroupedStorageUnitCollection<String, Storage_Xref_Waste>> temp = vm.StorageUnitsToAddGroupedCopy.Where(g => g.Key == groupLabel.Text).ToList();
                temp[0].Clear();
                temp[0].AddRange(group[0]);
                group[0].Clear();
            }
            else if (group[0].Count() == 0)
            {
                group[0].StateIcon = "expandedicon.png";
                foreach (Storage_Xref_Waste unit in vm.StorageUnitsToAddGroupedCopy.Where(g => g.Key == groupLabel.Text).ToList()[0])
                {
                    group[0].Add(unit);
                }
            }
            vm.IsBusy = false;
        }
	}
}
