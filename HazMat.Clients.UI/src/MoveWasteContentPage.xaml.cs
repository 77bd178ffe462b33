/*
 * Drives a page where the user marks grouped waste storage units for moving, using one select-all
 * switch, one switch per group and one per unit. Toggling a switch pushes the change down to the
 * units, or up to the group switch and the select-all switch. The Globals flags and each group's
 * changeChildren flag stop these programmatic toggles from echoing back through the other
 * handlers. Collapsing a group moves its units into the same-key group of StorageUnitsGroupedCopy
 * and empties it, so every handler falls back to the copy when a visible group has no items.
 * CollapsedState and unitsChanging are static and shared by every instance of the page.
 */
using HazMat.Clients.Portable;
using HazMat.Utils.Helpers;
using HazMat.DataObjects;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Input;
using Xamarin.Forms;

namespace HazMat.Clients.UI.Pages.HazMat
{
    public partial class MoveWasteContentPage : ContentPage
    {
        private MoveWasteViewModel vm;
        /// <summary>
        /// Static, so shared by all instances. False means the groups are expanded, so the first
        /// press of the expand/collapse button collapses them.
        /// </summary>
        private static bool CollapsedState;
        private Storage_Xref_Waste lastChanged;
        /// <summary>
        /// Counts group-switch events that arrive while the group's changeChildren is false;
        /// groupSelectedChanged resets it.
        /// </summary>
        private static int unitsChanging;
        private List<string> BtnOptions = new List<string> {
                                    Localize.GetString("Batch"), Localize.GetString("Unit"), Localize.GetString("Zone")
                                };
        private string Last = "";
        /// <summary>
        /// Reads the BindingContext on first access and caches it in vm.
        /// </summary>
        private MoveWasteViewModel ViewModel => vm ?? (vm = BindingContext as MoveWasteViewModel);

        public ICommand SelectedChange { get; set; }
        public ICommand GroupChange { get; set; }
        public MoveWasteContentPage()
        {
            InitializeComponent();
            Icon = Device.OnPlatform("list.png", "", "");
            // Device.OnPlatform takes the iOS, Android and Windows Phone values in that order, so
            // horizontal padding is 10 on iOS and Android and 0 on Windows Phone.
            Padding = new Thickness(Device.OnPlatform(10, 10, 0), 20, Device.OnPlatform(10, 10, 0), 5);
            // Leaves 200 units of screen height for the rest of the page on iOS and Android, and
            // none on Windows Phone.
            mainLayout.HeightRequest = App.ScreenHeight - Device.OnPlatform(200, 200, 0);

        }

        public MoveWasteContentPage(ref MoveWasteViewModel vm) : this()
        {
            this.vm = vm;
            // The XAML bindings then resolve against the same view model that the handlers reach
            // through vm.
            BindingContext = vm;
        }



        protected override void OnAppearing()
        {
            base.OnAppearing();
        }

        public void OnResume()
        {
        }

        private void SelectAllChange(object s, EventArgs e)
        {
            vm.IsBusy = true;
            var switcher = (Switch)s;
            // Clearing these flags makes groupSelectedChanged and OnSelectedChanged return at once
            // for every switch this loop flips, so the loop alone decides each value.
            Globals.canTriggerChildren = false;
            Globals.canTriggerParent = false;
            Globals.updateCount = false;
            foreach (var group in vm.StorageUnitsGrouped)
            {
                if (group.IsMovingGroup != switcher.IsToggled)
                {
                    // Marks the change as coming from above, so the group handler may push it down
                    // to the units.
                    group.changeChildren = true;
                    group.IsMovingGroup = switcher.IsToggled;
                    Globals.canTriggerChildren = false;
                    Globals.canTriggerParent = false;
                    // A collapsed group is empty, so its units come from the same-key group in
                    // StorageUnitsGroupedCopy.
                    var units = group.Count() == 0 ? vm.StorageUnitsGroupedCopy.Where(g1 => g1.Key == group.Key).FirstOrDefault() : group;
                    foreach (var unit in units)
                    {
                        if (unit.IsMoving != switcher.IsToggled)
                        {
                            unit.IsMoving = switcher.IsToggled;
                        }

                    }
                }
            }
            // The flags are restored only after every group and unit has been set.
            Globals.canTriggerParent = true;
            Globals.canTriggerChildren = true;
            Globals.updateCount = true;
            vm.IsBusy = false;
        }

        private void groupSelectedChanged(object s, EventArgs e)
        {
            if (!Globals.canTriggerParent)
            {
                return;
            }
            vm.IsBusy = true;
            var switcher = (Switch)s;
            var sGroup = (GroupedStorageUnitCollection<string, Storage_Xref_Waste>)switcher.BindingContext;
            if (sGroup == null)
            {
                vm.IsBusy = false;
                return;
            }
            // A false changeChildren means OnSelectedChanged flipped this switch to match its
            // units, so the units are left alone. After one such event on iOS and Android, or two
            // on Windows Phone, the flag returns to true, and the next user toggle reaches the
            // units again.
            if (!sGroup.changeChildren)
            {
                unitsChanging++;
                if (unitsChanging >= Device.OnPlatform(1, 1, 2))
                {
                    unitsChanging = 0;
                    sGroup.changeChildren = true;
                }
                vm.IsBusy = false;
                return;
            }
            // The group key comes from the header. The switch sits in a StackLayout inside a Grid
            // whose second child is the group label, so this depends on that XAML layout.
            var grid = (Grid)((StackLayout)switcher.Parent).Parent;
            var groupLabel = (Label)grid.Children[1];

            var group = vm.StorageUnitsGrouped.Where(g => g.Key == groupLabel.Text).FirstOrDefault();
            if (group == null)
            {
                return;
            }
            if (group.Count() == 0)//need to get group from original group including collapsed items
            {
                group = vm.StorageUnitsGroupedCopy.Where(g => g.Key == groupLabel.Text).FirstOrDefault();
            }

            foreach (var unit in group)
            {
                if (unit.IsMoving != switcher.IsToggled)
                {
                    unit.UpdateParent = false;
                    unit.IsMoving = switcher.IsToggled;
                }
            }

            // Skipped while SelectAllChange is running, because that handler sets updateCount to
            // false.
            if (Globals.updateCount) countSelected();
            vm.IsBusy = false;
        }

        /// <summary>
        /// Handles a unit switch. It rebuilds the unit's group key, then sets the group switch and
        /// the select-all switch to match.
        /// </summary>
        private void OnSelectedChanged(object s, EventArgs e)
        {
            if (!Globals.canTriggerChildren)
            {
                return;
            }
            vm.IsBusy = true;
            var switcher = (Switch)s;
            if (switcher.BindingContext == null)
            {
                return;
            }
            var unit = (Storage_Xref_Waste)(switcher).BindingContext;
            GroupedStorageUnitCollection<string, Storage_Xref_Waste> group = null;
            // Units without a waste code belong to the "No Last Waste" group. Other units use a
            // key built from description and waste code, e.g. description Paint with waste W1
            // gives "Paint (W1)".
            if (unit.HZ_Waste == "" || unit.HZ_Waste == null)
            {
                var temp = vm.StorageUnitsGrouped.Where(g => g.Key == "No Last Waste").FirstOrDefault();
                if (temp.Count == 0)//need to get group from original group including collapsed items
                {
                    group = vm.StorageUnitsGroupedCopy.Where(g => g.Key == "No Last Waste").FirstOrDefault();
                }
                else
                {
                    group = temp;
                }
            }
            else
            {
                var temp = vm.StorageUnitsGrouped.Where(g => g.Key == unit.HZ_Description + " (" + unit.HZ_Waste + ")").FirstOrDefault();
                if (temp.Count == 0)//need to get group from original group including collapsed items
                {
                    group = vm.StorageUnitsGroupedCopy.Where(g => g.Key == unit.HZ_Description + " (" + unit.HZ_Waste + ")").FirstOrDefault();
                }
                else
                {
                    group = temp;
                }
            }


            // Example: in a group of 3, all 3 moving turns the group switch on, and clearing any
            // one turns it off. changeChildren is set to false first, so groupSelectedChanged does
            // not push the new group value back down to the units.
            if (group.Where(u => u.IsMoving).ToList().Count() == group.Count)
            {
                if (!group.IsMovingGroup)
                {
                    group.changeChildren = false;
                    group.IsMovingGroup = true;
                }
            }
            else
            {
                if (group.IsMovingGroup)
                {
                    group.changeChildren = false;
                    lastChanged = unit;
                    group.IsMovingGroup = false;
                }
            }
            countSelected();


            vm.IsBusy = false;
        }

        /// <summary>
        /// Counts moving units across all groups, using the copy for collapsed ones. It turns
        /// select-all on only when every unit moves, e.g. 10 of 10 gives on and 9 of 10 gives off.
        /// </summary>
        private string countSelected()
        {
            int sunits = vm.StorageUnits.Count();
            int selected = 0;
            foreach (var group in vm.StorageUnitsGrouped)
            {
                GroupedStorageUnitCollection<string, Storage_Xref_Waste> g = null;
                if (group.Count == 0)//need to get group from original group including collapsed items
                {
                    g = vm.StorageUnitsGroupedCopy.Where(g1 => g1.Key == group.Key).ToList()[0];
                }
                else
                {
                    g = group;
                }
                int s = g.Where(u => u.IsMoving).ToList().Count();
                selected += s;
            }

            // Detaching the handler keeps SelectAllChange from running and re-toggling every unit
            // when the switch is set from code.
            selectAll.Toggled -= SelectAllChange;
            if (selected == sunits)
            {
                if (!selectAll.IsToggled)
                {
                    selectAll.IsToggled = true;
                }

            }
            else
            {
                if (selectAll.IsToggled)
                {
                    selectAll.IsToggled = false;
                }
            }
            selectAll.Toggled += SelectAllChange;
            return "";
        }

        /// <summary>
        /// Collapses or expands every group, depending on the shared CollapsedState.
        /// </summary>
        private void allGroupVisibilityChange(object s, EventArgs e)
        {
            vm.IsBusy = true;
            if (CollapsedState)//expand all 
            {
                exColBtn.Text = Localize.GetString("Collapse_All");
                foreach (GroupedStorageUnitCollection<string, Storage_Xref_Waste> group in vm.StorageUnitsGrouped)
                {
                    group.StateIcon = "expandedicon.png";
                    // Only empty groups are refilled, so a group the user already expanded on its
                    // own does not get duplicate units.
                    if (group.Count() == 0) // stuff was hidden
                    {
                        foreach (Storage_Xref_Waste uw in vm.StorageUnitsGroupedCopy.Where(g1 => g1.Key == group.Key).FirstOrDefault())
                        {
                            group.Add(uw);
                        }
                    }
                }
            }
            else if (!CollapsedState)
            { // collapse all
                exColBtn.Text = Localize.GetString("Expand_All");
                foreach (GroupedStorageUnitCollection<string, Storage_Xref_Waste> group in vm.StorageUnitsGrouped)
                {
                    group.StateIcon = "collapsedicon.png";
                    // A group already collapsed on its own has its units in the copy, so it is
                    // skipped to keep that copy intact.
                    if (group.Count() != 0)
                    {
                        var g = vm.StorageUnitsGroupedCopy.Where(g1 => g1.Key == group.Key).FirstOrDefault();
                        // The copy is cleared before it is refilled, so it holds exactly the
                        // group's current units.
                        g.Clear();
                        g.AddRange(group);
                        group.Clear();
                    }
                
                }
            }
            CollapsedState = !CollapsedState;
            vm.IsBusy = false;
        }

        /// <summary>
        /// Collapses or expands one group, based on whether it currently has items. The sender is
        /// the header StackLayout, whose first child is a Grid with the group label as its second
        /// child.
        /// </summary>
        private void groupVisibilityChange(object s, EventArgs e)
        {
            vm.IsBusy = true;
            StackLayout sl = (StackLayout)s;
            Grid g = (Grid)sl.Children[0];

            Label groupLabel = (Label)g.Children[1];
            var group = vm.StorageUnitsGrouped.Where(g1 => g1.Key == groupLabel.Text).ToList();
            if (group[0].Count() != 0) // collapse
            {
                group[0].StateIcon = "collapsedicon.png";
                var gList = vm.StorageUnitsGroupedCopy.Where(g1 => g1.Key == groupLabel.Text).ToList();
                gList[0].Clear();
                gList[0].AddRange(group[0]);
                group[0].Clear();
            }
            else if (group[0].Count() == 0)
            {   //expand
                group[0].StateIcon = "expandedicon.png";
                var groupD = vm.StorageUnitsGroupedCopy.Where(g1 => g1.Key == groupLabel.Text).ToList();
                // Expanding leaves the copy filled; the next collapse clears it before refilling
                // it.
                foreach (Storage_Xref_Waste unit in groupD[0])
                {
                    group[0].Add(unit);

                }
            }
            vm.IsBusy = false;
        }
    }
}
