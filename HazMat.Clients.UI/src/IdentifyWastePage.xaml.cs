/*
 * Code-behind for a page that looks up waste by a scanned or typed storage unit or tracking ID,
 * and lets the user mark grouped storage units as moving. A scan is trimmed and upper-cased,
 * stored in the view model's TargetFilter, and then one of two load commands runs, chosen by the
 * search selector. Group switches and unit switches update each other, and the changeChildren
 * flag, the Globals flags and the static unitsChanging counter keep these updates from echoing
 * back. Collapsing a group moves its units out of TrackedObjectsGrouped into the matching group in
 * TrackedObjectsGroupedCopy, and expanding moves them back. Tapping a GPS label checks location
 * permission before it opens a map.
 */
using System;
using System.Linq;
using System.Collections.Generic;
using System.Text;
using Xamarin.Forms;
using MvvmHelpers;
using HazMat.DataObjects;
using HazMat.Clients.Portable;
using HazMat.DataObjects.HelperObjects;
using HazMat.Clients.UI.Pages.Maps;
using Plugin.Geolocator.Abstractions;
using Plugin.Geolocator;
using Plugin.Permissions;
using Plugin.Permissions.Abstractions;
using HazMat.Utils.Helpers;
using ZXing.Net.Mobile.Forms;
using Syncfusion.SfAutoComplete.XForms;
using Syncfusion.SfComboBox.XForms;

namespace HazMat.Clients.UI.Pages.HazMat
{
    public partial class IdentifyWastePage : ContentPage
    {
        /// <summary>
        /// Set by the two parameterized constructors; the handlers below read this field directly
        /// rather than the ViewModel property.
        /// </summary>
        private IdentifyWasteViewModel vm;

        IdentifyWasteViewModel ViewModel
        {
            get
            {
                // Caches the BindingContext cast on first use; if BindingContext is not an
                // IdentifyWasteViewModel the result is null and the cast is tried again on the
                // next call.
                return vm ?? (vm = BindingContext as IdentifyWasteViewModel);
            }
        }

        /// <summary>
        /// Static, so it is shared by every instance of the page; false means the groups are
        /// expanded, so the first tap on the collapse-all control collapses them.
        /// </summary>
        static bool CollapsedState = false;
        /// <summary>
        /// Static count of unit switch events that arrive while a group's changeChildren is false.
        /// </summary>
        static int unitsChanging = 0;
        /// <summary>
        /// Order matters: index 0 is the unit search and index 1 is the tracking ID search,
        /// matching the SelectedIndex checks below.
        /// </summary>
        List<String> SearchOptions = new List<String>() { Localize.GetString("Unit"), Localize.GetString("TrackingID") };
        List<String> BtnOptions = new List<String>() { Localize.GetString("Info"), Localize.GetString("Contents") };
        /// <summary>
        /// Last accepted scan value, trimmed and upper-case, used to ignore repeated scans.
        /// </summary>
        string Last = "";

        public IdentifyWastePage()
        {
            InitializeComponent();
            searchGroup.Items = SearchOptions;

            // Device.OnPlatform takes the iOS, Android and Windows Phone values in that order, so
            // there is 10 of side padding on iOS and Android and 0 on the third platform.
            Padding = new Thickness(Device.OnPlatform(10, 10, 0), 20, Device.OnPlatform(10, 10, 0), 5);
            Icon = Device.OnPlatform("info.png", "", "");
        }

        /// <summary>
        /// Reuses the caller's view model; vm has to be assigned before ValidateTheParameters,
        /// which reads vm.PromptTrackingID.
        /// </summary>
        public IdentifyWastePage(ref IdentifyWasteViewModel vm)
            : this()
        {
            this.vm = vm;
            BindingContext = vm;
            Padding = new Thickness(Device.OnPlatform(10, 10, 0), 20, Device.OnPlatform(10, 10, 0), 5);

            ValidateTheParameters();

            unit.Focus();
        }

        public IdentifyWastePage(string displayName, List<HZP_MobileMenusAppletDetails> appParams)
            : this()
        {
            // Standalone
            Title = displayName;
            // Standalone use builds its own view model from the applet parameters and this page's
            // Navigation.
            BindingContext = vm = new IdentifyWasteViewModel(this.Navigation, appParams);
            UpdatePage();
            ValidateTheParameters();
        }

        private void ValidateTheParameters()
        {
            // Without tracking ID prompting the selector is hidden, so the search stays at its
            // initial index.
            if (!vm.PromptTrackingID)
            {
                searchGroup.IsVisible = false;
            }
        }

        protected override void OnAppearing()
        {
            base.OnAppearing();
        }

        #region Update Page
        /// <summary>
        /// Currently empty; the standalone constructor and OnResume both call it.
        /// </summary>
        private void UpdatePage()
        {

        }

        //Called when app is resumed while on current Page
        public void OnResume()
        {
            UpdatePage();
        }
        #endregion

        #region Events
        private void sourceChanged(object s, QRCodeData qrCode)
        {
            // Ignores scans that report an error or carry no raw text.
            if (!String.IsNullOrWhiteSpace(qrCode.ErrorMessage) || String.IsNullOrWhiteSpace(qrCode.OriginalInputValue)) return;
            var input = qrCode.OriginalInputValue;

            // The parsed UnitID takes priority over the raw input; for example, raw " abc-1 " with
            // no UnitID becomes "ABC-1".
            if (!String.IsNullOrWhiteSpace(qrCode.UnitID)) input = qrCode.UnitID;
            input = input.Trim().ToUpper();
            // Prevents from scanning the same text multiple times.
            if (input == Last) return;

            unit.Text = input;
            Last = input;

            // Index 0 loads the tracking IDs held in the unit, and any other index loads a single
            // tracking ID; the null-conditional call does nothing if the command is not set.
            if (searchGroup.SelectedIndex == 0)
            {
                //Search wastes in this unit; false for TrackingIDS
                var underscope = false;
                vm.TargetFilter = unit.Text;
                vm.LoadSourceTrackingidsCommand?.Execute(underscope);
            }
            else
            {
                //Search wastes by tracking id; false for trackingid
                var underscope = false;
                vm.TargetFilter = unit.Text;
                vm.LoadSourceTrackingidCommand?.Execute(underscope);
            }
            
        }

        private void sourceTextChanged(object s, EventArgs e)
        {
        }
        #endregion

        /// <summary>
        /// Swaps the info panes and clears the view model lists so results from one search mode are
        /// not shown in the other; an index other than 0 or 1 changes nothing.
        /// </summary>
        private void SearchSelectorChange(object s, EventArgs e)
        {
            if (searchGroup.SelectedIndex == 0)
            {
                lblSearchItem.Text = Localize.GetString("Storage_Unit");
                StorageUnitInfoPane.IsVisible = true;
                TrackingIDInfoPane.IsVisible = false;
                vm.ClearLists();
            }
            else if (searchGroup.SelectedIndex == 1)
            {
                lblSearchItem.Text = Localize.GetString("TrackingID");
                TrackingIDInfoPane.IsVisible = true;
                StorageUnitInfoPane.IsVisible = false;
                vm.ClearLists();
            }
        }

        private void groupSelectedChanged(object s, EventArgs e)
        {
            // Returns at once while Globals.canTriggerParent is false.
            if (!Globals.canTriggerParent) return;
            vm.IsBusy = true;
            var sw = (Switch)s;
            var Grp = (GroupedStorageUnitCollection<string, Storage_Xref_Waste>)sw.BindingContext;
            //If no Grouping, return BindingContext is set to null
            if (Grp == null)
            {
                vm.IsBusy = false;
                return;
            }

            //When looking through units within a group, Done so that group isn't changed when this happens
            if (!Grp.changeChildren)
            {
                unitsChanging++;
                if (unitsChanging >= Device.OnPlatform(1, 1, 2))
                {
                    //If a group is being looked through because of a group selected then that means every unit and group has been changed
                    //So changeChildren can be set back to true, and therefore a groups events can be triggered again
                    unitsChanging = 0;
                    Grp.changeChildren = true;
                }
                vm.IsBusy = false;
                return;
            }

            //If selected has been changed by either a user or a program, it will still be notified of this change and waits their until 
            //a group event or unit event is triggered. This just checks if its a trigger by the user, as a grouped selected
            var parent = (Grid)((StackLayout)sw.Parent).Parent;
            var groupLabel = (Label)parent.Children[1];
            var groupList = vm.TrackedObjectsGrouped.Where(g => g.Key == groupLabel.Text).FirstOrDefault();
            // An empty visible group means the group is collapsed, so its stored units in the copy
            // are updated instead.
            if (groupList.Count() == 0)
                groupList = vm.TrackedObjectsGroupedCopy.Where(g => g.Key == groupLabel.Text).FirstOrDefault();
            foreach (var unit in groupList)
            {
                if (unit.IsMoving != sw.IsToggled)
                {
                    //changes the switch from moving to not moving
                    unit.UpdateParent = false;
                    unit.IsMoving = sw.IsToggled;
                }
            }
            vm.IsBusy = false;
        }

        private void OnSelectedChanged(object s, EventArgs e)
        {
            // Returns at once while Globals.canTriggerChildren is false.
            if (!Globals.canTriggerChildren) return;
            vm.IsBusy = true;
            var sw = (Switch)s;
            if (sw.BindingContext == null)
            {
                vm.IsBusy = false;
                return;
            }
            var unit = (Storage_Xref_Waste)sw.BindingContext;
            GroupedStorageUnitCollection<string, Storage_Xref_Waste> Grp = null;
            //Finds the right group of the Unit
            if (unit.HZ_Waste == "" || unit.HZ_Waste == null)
            {
                var noLastWasteGroup = vm.TrackedObjectsGrouped.Where(g => g.Key == "No Last Waste").FirstOrDefault();
                // As in groupSelectedChanged, an empty visible group is collapsed, so the stored
                // copy is used.
                if (noLastWasteGroup.Count == 0)
                    Grp = vm.TrackedObjectsGroupedCopy.Where(g => g.Key == "No Last Waste").FirstOrDefault();
                else
                    Grp = noLastWasteGroup;
            }
            else
            {
                var wasteCodeSearch = vm.TrackedObjectsGrouped.Where(g => g.Key == unit.HZ_Description + " (" + unit.HZ_Waste + ")").FirstOrDefault();
                if (wasteCodeSearch.Count == 0)
                    Grp = vm.TrackedObjectsGroupedCopy.Where(g => g.Key == unit.HZ_Description + " (" + unit.HZ_Waste + ")").FirstOrDefault();
                else
                    Grp = wasteCodeSearch;

            }
            //If Last Unit is moving and all the others are too (or any others) then set the group to moving
            if (Grp.Where(u => u.IsMoving).ToList().Count == Grp.Count)
            {
                if (!Grp.IsMovingGroup)
                {
                    //Ensures that a Units Selected Changed Event doesn't get triggered
                    Grp.changeChildren = false;
                    //changes the switch from not moving to moving
                    Grp.IsMovingGroup = true;

                }
            }
            else if (Grp.IsMovingGroup)
            {
                //Ensures that a Units Selected Changed Event doesn't get triggered
                Grp.changeChildren = false;
                //changes the switch from moving to not moving
                Grp.IsMovingGroup = false;
            }
            vm.IsBusy = false;
        }

        private void allGroupVisibilityChange(object s, EventArgs e)
        {
            vm.IsBusy = true;
            if (CollapsedState)
            {
                // Expanding refills only the groups that are empty, from the copy with the same
                // key; the copy keeps its units until the next collapse clears it.
                foreach (var group in vm.TrackedObjectsGrouped)
                {
                    group.StateIcon = "expandedicon.png";
                    if (group.Count() == 0)
                    {
                        foreach (var grouping in vm.TrackedObjectsGroupedCopy.Where(g => g.Key == group.Key).FirstOrDefault())
                        {
                            group.Add(grouping);
                        }
                    }
                }
            }
            else if (!CollapsedState)
            {
                // Collapsing replaces each stored copy with the current units before emptying the
                // visible group, so nothing is lost.
                foreach (var group in vm.TrackedObjectsGrouped)
                {
                    group.StateIcon = "collapsedicon.png";
                    if (group.Count() != 0)
                    {
                        var savedGroup = vm.TrackedObjectsGroupedCopy.Where(g => g.Key == group.Key).FirstOrDefault();
                        savedGroup.Clear();
                        savedGroup.AddRange(group);
                        group.Clear();
                    }
                }
            }
            CollapsedState = !CollapsedState;
            vm.IsBusy = false;
        }

        private void groupVisibilityChange(object s, EventArgs e)
        {
            vm.IsBusy = true;
            // The sender is the group header StackLayout, whose first child Grid holds the key
            // label at index 1.
            var parent = (Grid)((StackLayout)s).Children[0];
            var groupLabel = (Label)parent.Children[1];
            var groupList = vm.TrackedObjectsGrouped.Where(g => g.Key == groupLabel.Text).ToList();
            // The current count decides the action: a non-empty group collapses, and an empty one
            // expands from its copy.
            if (groupList[0].Count() != 0)
            {
                groupList[0].StateIcon = "collapsedicon.png";
                var savedGroup = vm.TrackedObjectsGroupedCopy.Where(g => g.Key == groupLabel.Text).ToList();
                savedGroup[0].Clear();
                savedGroup[0].AddRange(groupList[0]);
                groupList[0].Clear();
            }
            else if (groupList[0].Count() == 0)
            {
                groupList[0].StateIcon = "expandedicon.png";
                foreach (var unit in vm.TrackedObjectsGroupedCopy.Where(g => g.Key == groupLabel.Text).ToList()[0])
                {
                    groupList[0].Add(unit);
                }
            }
            vm.IsBusy = false;
        }

        private async void TapGestureRecognizer_Tapped(object sender, EventArgs e)
        {
            var gps = (Label)sender;
            try
            {
                // Checks the status, shows the rationale alert when the platform asks for it, then
                // requests permission and reads the status returned for Location.
                PermissionStatus status = await CrossPermissions.Current.CheckPermissionStatusAsync(Permission.Location);
                if (status != PermissionStatus.Granted)
                {
                    if (await CrossPermissions.Current.ShouldShowRequestPermissionRationaleAsync(Permission.Location))
                    {
                        await DisplayAlert("Location Needed", "Location Required To use this Feature.", "OK");
                    }
                    var results = await CrossPermissions.Current.RequestPermissionsAsync(Permission.Location);
                    status = results[Permission.Location];
                }

                if (status == PermissionStatus.Granted)
                {
                    // Opens the map with the tapped GPS text and the current unit entry text, both
                    // upper-cased.
                    await Navigation.PushAsync(new MapView(gps.Text.ToUpper(), unit.Text.ToUpper()));
                    return;
                }
                else if (status != PermissionStatus.Unknown)
                {
                    await DisplayAlert("Location Denied", "Can not continue, try again.", "OK");
                }
            }
            catch (System.Exception)
            {

            }
        }
    }
}
