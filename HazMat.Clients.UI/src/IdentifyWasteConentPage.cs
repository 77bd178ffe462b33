/*
 * Shows storage units grouped by waste, with a switch on each group and on each unit, and lets the
 * user expand or collapse one group or all of them. Collapsing a group moves its units into the
 * group with the same key in TrackedObjectsGroupedCopy and clears the visible group; expanding
 * adds them back from that copy. So while a group is collapsed, its units live only in the copy,
 * and every handler falls back to the copy when the visible group is empty. The group and unit
 * switch handlers keep each other in step through the group's changeChildren flag and the static
 * unitsChanging counter.
 */
using System;
using System.Collections.Generic;
using System.Linq;

using Xamarin.Forms;

using HazMat.Clients.Portable;
using HazMat.DataObjects;
using HazMat.Utils.Helpers;
using System.Windows.Input;


namespace HazMat.Clients.UI.Pages.HazMat
{
    public partial class IdentifyWasteConentPage : ContentPage
    {
        private IdentifyWasteViewModel vm;
        IdentifyWasteViewModel ViewModel
        {
            get
            {
                if (vm == null)
                    vm = BindingContext as IdentifyWasteViewModel;
                return vm;
            }
        }

        /// <summary>
        /// Static, so it is shared by every instance of this page. False means the next press of
        /// the expand/collapse-all button collapses.
        /// </summary>
        static bool CollapsedState = false;
        /// <summary>
        /// Counts group switch events that were skipped because changeChildren was false. It is
        /// static, so the count carries across groups and page instances.
        /// </summary>
        static int unitsChanging = 0;

        List<string> SearchOptions = new List<string> { Localize.GetString("Unit"), Localize.GetString("TrackingID") };
        List<string> BtnOptions = new List<string> { Localize.GetString("Info"), Localize.GetString("Contents") };

        string Last = "";
 
        public IdentifyWasteConentPage()
        {
            InitializeComponent();
            // Device.OnPlatform takes the iOS, Android and Windows Phone values in that order. So
            // the horizontal padding is 10 on iOS and Android and 0 on Windows Phone.
            Padding = new Thickness(10 * Device.OnPlatform(1,1,0), 20, 10 * Device.OnPlatform(1, 1, 0), 5);
            // Leaves 200 units of screen height free on iOS and Android; on Windows Phone the
            // layout asks for the full screen height.
            mainLayout.HeightRequest = App.ScreenHeight - (200 * Device.OnPlatform(1, 1, 0));
            Icon = (FileImageSource)Device.OnPlatform("list.png", "", "");
        }
        /// <summary>
        /// Stores the given view model both in the cached field and as BindingContext, so the
        /// ViewModel getter returns it without a cast.
        /// </summary>
        public IdentifyWasteConentPage(ref IdentifyWasteViewModel vm)
            : this()
        {
            //set globals
            this.vm = vm;
            BindingContext = vm;
            Padding = new Thickness(10 * Device.OnPlatform(1, 1, 0), 20, 10 * Device.OnPlatform(1, 1, 0), 5);
            ValidateTheParameters();
        }
        public IdentifyWasteConentPage(string displayName, List<HZP_MobileMenusAppletDetails> appParams) : this()
        {
            Title = displayName;
            // Assigns the new view model to both BindingContext and the cached field so the
            // ViewModel getter and bindings see the same object.
            BindingContext = vm = new IdentifyWasteViewModel(Navigation, appParams);
            UpdatePage();
            ValidateTheParameters();
        }

        private void ValidateTheParameters()
        {
        }

        protected override void OnAppearing()
        {
            base.OnAppearing();
        }

        void UpdatePage()
        {
        }

        public void OnResume()
        {
            UpdatePage();
        }

        void groupSelectedChanged(object s, EventArgs e)
        {
            if (!Globals.canTriggerParent)
                return;

            IdentifyWasteViewModel vm = ViewModel;

            vm.IsBusy = true;

            var mySwitch = (Switch)s;
            var group = (GroupedStorageUnitCollection<string, Storage_Xref_Waste>)mySwitch.BindingContext;

            if (group == null)
            {
                vm.IsBusy = false;
                return;
            }

            // changeChildren is false when OnSelectedChanged has just set IsMovingGroup from its
            // units, so the units are left unchanged here. Once the count reaches the platform
            // threshold (1 on iOS and Android, 2 on Windows Phone), the counter resets and the
            // flag is set back to true.
            if (!group.changeChildren)
            {
                unitsChanging++;
                if (unitsChanging >= (1 * Device.OnPlatform(1, 1, 2)))
                {
                    unitsChanging = 0;
                    group.changeChildren = true;
                }
                vm.IsBusy = false;
                return;
            }

            // Relies on the item template: the switch sits in a StackLayout inside a Grid, and the
            // Grid's second child is the label whose text is the group key.
            var grid = (Grid)((StackLayout)mySwitch.Parent).Parent;
            var groupLabel = (Label)grid.Children[1];

            //unselect all storage containers in the group that was unselected
            GroupedStorageUnitCollection<string, Storage_Xref_Waste> theGroup = vm.TrackedObjectsGrouped.Where(g => g.Key == groupLabel.Text).FirstOrDefault();
            //Check if it has any children becauseit may have been collapsed earlier and returned zero
            if (theGroup.Count() == 0)
                theGroup = vm.TrackedObjectsGroupedCopy.Where(g => g.Key == groupLabel.Text).FirstOrDefault();

            // UpdateParent is cleared on each changed unit before its IsMoving is set. Units that
            // already match the switch are skipped.
            foreach (Storage_Xref_Waste u in theGroup)
            {
                //only change siblings if the setting is different from the parent
                if (u.IsMoving != mySwitch.IsToggled)
                {
                    u.UpdateParent = false;
                    u.IsMoving = mySwitch.IsToggled;
                }
            }

            vm.IsBusy = false;
        }

        void OnSelectedChanged(object s, EventArgs e)
        {
            if (!Globals.canTriggerChildren)
                return;

            IdentifyWasteViewModel vm = ViewModel;

            vm.IsBusy = true;

            Switch mySwitch = (Switch)s;
            if (mySwitch.BindingContext == null)
            {
                vm.IsBusy = false;
                return;
            }

            Storage_Xref_Waste unit = (Storage_Xref_Waste)mySwitch.BindingContext;

            //get the group it is in
            GroupedStorageUnitCollection<string, Storage_Xref_Waste> theGroup = null;

            // A unit with a null or empty HZ_Waste belongs to the "No Last Waste" group. Any other
            // unit belongs to "Description (Waste)"; for example, description Solvent and waste W1
            // give the key "Solvent (W1)". A visible group with no units is collapsed, so its
            // units are looked up in the copy.
            if (unit.HZ_Waste == "" || unit.HZ_Waste == null)
            {
                GroupedStorageUnitCollection<string, Storage_Xref_Waste> group1 = vm.TrackedObjectsGrouped.Where(g => g.Key == "No Last Waste").FirstOrDefault();
                if (group1.Count == 0)
                    theGroup = vm.TrackedObjectsGroupedCopy.Where(g => g.Key == "No Last Waste").FirstOrDefault();
                else
                    theGroup = group1;
            }
            else
            {
                GroupedStorageUnitCollection<string, Storage_Xref_Waste> group1 = vm.TrackedObjectsGrouped.Where(g => g.Key == unit.HZ_Description + " (" + unit.HZ_Waste + ")").FirstOrDefault();
                if (group1.Count == 0)
                    theGroup = vm.TrackedObjectsGroupedCopy.Where(g => g.Key == unit.HZ_Description + " (" + unit.HZ_Waste + ")").FirstOrDefault();
                else
                    theGroup = group1;
            }

            // The group counts as moving only when every unit in it is moving: 3 of 3 sets it, 2
            // of 3 clears it. An empty group counts as moving, since 0 equals 0.
            if (theGroup.Count() == theGroup.Where(u => u.IsMoving).ToList().Count())
            {
                //if all are moving, set parent as moving
                if (!theGroup.IsMovingGroup)
                {
                    // changeChildren is set false before IsMovingGroup changes so that the group
                    // switch handler this triggers does not push the value back onto the units.
                    theGroup.changeChildren = false;
                    theGroup.IsMovingGroup = true;
                }
            }
            else
            {
                if (theGroup.IsMovingGroup)
                {
                    theGroup.changeChildren = false;
                    theGroup.IsMovingGroup = false;
                }

            }

            vm.IsBusy = false;
        }

        void allGroupVisibilityChange(object s, EventArgs e)
        {
            IdentifyWasteViewModel vm = ViewModel;
            vm.IsBusy = true;

            // When expanding, only groups that are currently empty are refilled from the copy. The
            // copy itself is left as it is until the next collapse replaces it.
            if (CollapsedState)
            {
                //change the button text
                exColBtn.Text = Localize.GetString("Collapse_All");

                foreach (var group in vm.TrackedObjectsGrouped)
                {
                    //expand the group
                    group.StateIcon = "expandedicon.png";
                    //add the units back
                    if (group.Count() == 0)
                    {
                        foreach (var u in vm.TrackedObjectsGroupedCopy.Where(g => g.Key == group.Key).FirstOrDefault())
                            group.Add(u);
                    }
                }

            }
            else if (!CollapsedState)
            {
                //change the button text
                exColBtn.Text = Localize.GetString("Expand_All");

                // When collapsing, each non-empty group overwrites its copy with its current units
                // and is then cleared. A group that is already empty keeps whatever its copy
                // holds.
                foreach (var group in vm.TrackedObjectsGrouped)
                {
                    //collapse the group
                    group.StateIcon = "collapsedicon.png";
                    //remove the units from it only
                    if (group.Count() != 0)
                    {
                        var theGroup = vm.TrackedObjectsGroupedCopy.Where(g => g.Key == group.Key).FirstOrDefault();
                        //remove units from the copy back
                        theGroup.Clear();
                        //add units to the copy reference
                        theGroup.AddRange(group);
                        //remove the units from the visible group
                        group.Clear();
                    }
                }
            }

            //flip current state
            CollapsedState = !CollapsedState;
            vm.IsBusy = false;
        }

        void groupVisibilityChange(object s, EventArgs e)
        {
            IdentifyWasteViewModel vm = ViewModel;
            vm.IsBusy = true;

            // Here the sender is the group header StackLayout. Its first child is the Grid, and
            // the group label is the Grid's second child.
            var grid = (Grid)((StackLayout)s).Children[0];
            var groupLabel = (Label)grid.Children[1];

            var theGroup = vm.TrackedObjectsGrouped.Where(g => g.Key == groupLabel.Text).ToList();

            // Takes the first group whose key matches the label and toggles it based on whether it
            // is empty.
            if (theGroup[0].Count() != 0) //already showing values, remove them
            {
                //change the icon
                theGroup[0].StateIcon = "collapsedicon.png";

                var tc1 = vm.TrackedObjectsGroupedCopy.Where(g => g.Key == groupLabel.Text).ToList();
                tc1[0].Clear(); //incase they already has old values

                tc1[0].AddRange(theGroup[0]);
                theGroup[0].Clear();
            }
            else if (theGroup[0].Count() == 0) //not showing values, add them back
            {
                //change the icon
                theGroup[0].StateIcon = "expandedicon.png";

                // Appends the copied units to the visible group without clearing the copy. The
                // copy is overwritten on the next collapse.
                foreach (var u in vm.TrackedObjectsGroupedCopy.Where(g => g.Key == groupLabel.Text).ToList()[0])
                    theGroup[0].Add(u);
            }
            vm.IsBusy = false;
        }
    }
}
