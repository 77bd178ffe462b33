/*
 * A Xamarin.Forms page lists storage units in groups and lets the user pick which ones to
 * reclassify, using one switch per unit, one per group and a select-all switch. The Toggled
 * handlers keep these three levels in step, and they use static flags in Globals and each group's
 * changeChildren so that a value pushed from one level does not echo back through another level's
 * handler. To collapse a group, its units move into the group with the same key in
 * StorageUnitsGroupedCopy and the visible group is emptied; expanding copies them back. For that
 * reason, any code that reads an empty visible group looks up its units in the copy instead.
 */
using System;
using System.Windows.Input;
using Xamarin.Forms;
using System.Collections.Generic;
using System.Linq;
using HazMat.Clients.Portable;
using HazMat.DataObjects;
using HazMat.Utils.Helpers;

namespace HazMat.Clients.UI.Pages.HazMat
{
    public partial class ReclassifyWasteContentPage : ContentPage
    {
        /// <summary>
        /// Set by the ref constructor or lazily through ViewModel; every handler reads this field
        /// directly.
        /// </summary>
        ReclassifyWasteViewModel vm;
        public ICommand SelectedChange { get; set; }
         public ICommand GroupChange { get; set; }
        /// <summary>
        /// Static, so it is shared by every instance of the page; false means groups are shown
        /// expanded, and allGroupVisibilityChange flips it.
        /// </summary>
        static bool CollapsedState = false;
        Storage_Xref_Waste lastChanged = null;
        /// <summary>
        /// Counts group Toggled events that groupSelectedChanged ignores before it re-arms
        /// changeChildren; the limit is 1 on iOS and Android and 2 on Windows Phone.
        /// </summary>
        static int unitsChanging = 0;
        
        List<string> BtnOptions = new List<string> { Localize.GetString("Batch") , Localize.GetString("Unit") ,  Localize.GetString("Zone") };
        string Last = "";

        ReclassifyWasteViewModel ViewModel
        {
            // Gives null when BindingContext is not a ReclassifyWasteViewModel.
            get { return vm ?? (vm = BindingContext as ReclassifyWasteViewModel); }
        }

        public ReclassifyWasteContentPage()
        {
            InitializeComponent();

            // Device.OnPlatform takes its values in the order iOS, Android, Windows Phone, so only
            // iOS gets a tab icon here.
            Icon = (FileImageSource)Device.OnPlatform<string>("list.png", "", "");
            
            Padding = new Thickness(Device.OnPlatform(10, 10, 0), 20, Device.OnPlatform(10, 10, 0), 5);
            
            // For example, with a ScreenHeight of 800 the layout asks for 600 on iOS and Android
            // and the full 800 on Windows Phone.
            mainLayout.HeightRequest = App.ScreenHeight - Device.OnPlatform(200, 200, 0);
        }

        public ReclassifyWasteContentPage(ref ReclassifyWasteViewModel vm) : this()
        {
            this.vm = vm;
            BindingContext = vm;

        }
        

        protected override void OnAppearing()
        {
            base.OnAppearing();
        }

        public void OnResume()
        {


        }

        /// <summary>
        /// All three flags are cleared first, so the group and unit handlers return at once while
        /// this loop sets every group and unit itself, and the count is not rebuilt for each
        /// switch. Groups that already match the switch are skipped, along with their units.
        /// </summary>
        private void SelectAllChange(object s, EventArgs e)
        {
            vm.IsBusy = true;
            Switch allUnits = (Switch)s;
            Globals.canTriggerChildren = false;
            Globals.canTriggerParent = false;
            Globals.updateCount = false;
            foreach (GroupedStorageUnitCollection<string, Storage_Xref_Waste> group in vm.StorageUnitsGrouped)
            {
                if (group.IsMovingGroup != allUnits.IsToggled)
                {
                    // This is set before IsMovingGroup changes so that later group toggles push
                    // their value down to the units again.
                    group.changeChildren = true;
                    group.IsMovingGroup = allUnits.IsToggled;

                    Globals.canTriggerChildren = false;
                    Globals.canTriggerParent = false;
                    // An empty group is collapsed, so its units are read from the copy.
                    var units = group.Count() == 0 ? vm.StorageUnitsGroupedCopy.Where(g => g.Key == group.Key).FirstOrDefault() : group;
                    foreach (var unit in units)
                    {

                        if (unit.IsMoving != allUnits.IsToggled)
                        {
                            unit.IsMoving = allUnits.IsToggled;
                        }
                    }
                }
            }
            Globals.canTriggerParent = true;
            Globals.canTriggerChildren = true;
            Globals.updateCount = true;
            vm.IsBusy = false;
        }
        
        /// <summary>
        /// Runs when a group switch toggles and copies its value onto every unit in the group. If
        /// changeChildren is false, the toggle came from OnSelectedChanged mirroring its units, so
        /// the value is not pushed down; the handler only counts the event toward re-arming the
        /// flag.
        /// </summary>
        private void groupSelectedChanged(object s, EventArgs e)
        {
            if (!Globals.canTriggerParent)
            {
                return;
            }
            vm.IsBusy = true;

            Switch unitsSwitch = (Switch)s;
            GroupedStorageUnitCollection<string, Storage_Xref_Waste> groupSelected = ((GroupedStorageUnitCollection<string, Storage_Xref_Waste>)unitsSwitch.BindingContext);
            if(groupSelected == null)
            {
                vm.IsBusy = false;

                return;
            }
            if (!groupSelected.changeChildren)
            {
                unitsChanging++;
                // On Android the first ignored event resets the counter to 0 and re-arms the flag;
                // on Windows Phone it takes two events.
                if (unitsChanging >= Device.OnPlatform(1, 1, 2))
                {
                    unitsChanging = 0;
                    groupSelected.changeChildren = true;
                }
                
                vm.IsBusy = false;

                return ;
            }
            // The group key is read from the label that is the second child of the Grid holding
            // the switch's StackLayout, so a change to that XAML nesting breaks this cast.
            Grid grid = (Grid)((StackLayout)unitsSwitch.Parent).Parent;
            var groupLabel = (Label)grid.Children[1];
             
            var groups = vm.StorageUnitsGrouped.Where(g => g.Key == groupLabel.Text).FirstOrDefault();
            if (groups == null)
            {
                vm.IsBusy = false;

                return;
            }
            if (groups.Count() == 0)
            {
                groups = vm.StorageUnitsGroupedCopy.Where(g => g.Key == groupLabel.Text).FirstOrDefault();
                 
            } 
            foreach (var unit in groups)
            {
                
                    
                    if (unit.IsMoving != unitsSwitch.IsToggled)
                    {
                        unit.UpdateParent = false;
                        unit.IsMoving = unitsSwitch.IsToggled;
                      

                    } 
            
            }




            // While select-all is running updateCount is false, and the selection is not recounted
            // here.
            if (Globals.updateCount)
            {
                countSelected();
            }
            vm.IsBusy = false;
        }

        /// <summary>
        /// Runs when one unit's switch toggles and updates its group's switch to match. The unit's
        /// group key is "No Last Waste" when HZ_Waste is null or empty; otherwise it is
        /// "Description (Waste)", so HZ_Description "Solvent" with HZ_Waste "W1" gives "Solvent
        /// (W1)". That key must equal the key of a group.
        /// </summary>
        private void OnSelectedChanged(object s, EventArgs e)
        {
           
            if (!Globals.canTriggerChildren)
            {
                return;
            }
            vm.IsBusy = true;
            Switch unitSwitch = ((Switch)s);
            if (unitSwitch.BindingContext == null)
            {
                vm.IsBusy = false;
                return;
            }
            Storage_Xref_Waste unit = (Storage_Xref_Waste)unitSwitch.BindingContext;
            GroupedStorageUnitCollection<string, Storage_Xref_Waste> groupToTrigger = null;
            if (unit.HZ_Waste == "" || unit.HZ_Waste == null)
            {
                var nowaste = vm.StorageUnitsGrouped.Where(g => g.Key == "No Last Waste").FirstOrDefault();
                if (nowaste.Count() == 0)
                {
                    groupToTrigger = vm.StorageUnitsGroupedCopy.Where(g => g.Key == "No Last Waste").FirstOrDefault();
                }
                else
                {
                    groupToTrigger = nowaste;
                }
            }
            else
            {
               
                var now = vm.StorageUnitsGrouped.Where(g => g.Key == unit.HZ_Description + " (" + unit.HZ_Waste + ")").FirstOrDefault();
                if(now.Count() == 0)
                {
                    groupToTrigger = vm.StorageUnitsGroupedCopy.Where(g => g.Key == unit.HZ_Description + " (" + unit.HZ_Waste + ")").FirstOrDefault();

                }
                else
                {
                    groupToTrigger = now;
                }
            }
            
            


                // The group switch turns on only when all of its units are moving. For a group of
                // 3 with 2 moving it turns off; changeChildren is cleared first so that
                // groupSelectedChanged does not then switch all 3 units off.
                if (groupToTrigger.Where(u => u.IsMoving == true).ToList().Count() == groupToTrigger.Count())
                {
                   
                    if (!groupToTrigger.IsMovingGroup)
                    {
                      groupToTrigger.changeChildren = false;
                      groupToTrigger.IsMovingGroup = true;
                    }
                }

                else
                {
                    if (groupToTrigger.IsMovingGroup)
                    {
                        groupToTrigger.changeChildren = false;
                        lastChanged = unit;
                        groupToTrigger.IsMovingGroup = false;
                    }
                }
            

            countSelected();
            vm.IsBusy = false;

        }

        /// <summary>
        /// Adds up the moving units across all groups, reading collapsed groups from the copy, and
        /// compares the total with vm.StorageUnits. The select-all switch is turned on only when
        /// the two are equal. The returned string is always empty.
        /// </summary>
        private string countSelected()
        {
            int num = vm.StorageUnits.Count();
            int count = 0;
            foreach (GroupedStorageUnitCollection<string, Storage_Xref_Waste> group in vm.StorageUnitsGrouped)
            {
                GroupedStorageUnitCollection<string, Storage_Xref_Waste> groupsCopy;
                if (group.Count() == 0)
                {
                    // ToList()[0] throws if no group in the copy has this key.
                    groupsCopy = vm.StorageUnitsGroupedCopy.Where(g => g.Key == group.Key).ToList()[0];
                }
                else
                {
                    groupsCopy = group;
                }

                var units = groupsCopy.Where(u => u.IsMoving == true).ToList().Count();
                count += units;
            }

            // The handler is detached while the switch is set so that updating it does not run
            // SelectAllChange and overwrite every unit.
            selectAll.Toggled -= SelectAllChange;

            if (count == num)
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
        /// Expands or collapses every group at once, depending on the shared CollapsedState. When
        /// expanding, units are added back only to groups that are currently empty.
        /// </summary>
        private void allGroupVisibilityChange(object s, EventArgs e)
        {
            vm.IsBusy = true;
            if (CollapsedState)
            {
                exColBtn.Text = Localize.GetString("Collapse_All");
                foreach (var group in vm.StorageUnitsGrouped)
                {
                    group.StateIcon="expandedicon.png";
                    if (group.Count() == 0)
                    {
                        var g = vm.StorageUnitsGroupedCopy.Where(g2 => g2.Key == group.Key).FirstOrDefault();

                        foreach (var unit in g)
                        {
                            group.Add(unit);
                        }
                    }
                }

            }
            else if (!CollapsedState)
            {
                exColBtn.Text = Localize.GetString("Expand_All");
                foreach (var group in vm.StorageUnitsGrouped)
                {
                    group.StateIcon = "collapsedicon.png";
                    if (group.Count != 0)
                    {
                        var groupInList = vm.StorageUnitsGroupedCopy.Where(g => g.Key == group.Key).FirstOrDefault();
                        // The copy is cleared and refilled before the visible group is emptied, so
                        // it holds exactly the units that were on screen.
                        groupInList.Clear();
                        groupInList.AddRange(group);
                        group.Clear();
                    }
                }
            }

            CollapsedState = !CollapsedState;
            vm.IsBusy = false;

        }


        /// <summary>
        /// The sender is the group header StackLayout, whose first child is the Grid holding the
        /// key label at index 1. The tap toggles only this group and leaves CollapsedState
        /// unchanged.
        /// </summary>
        void groupVisibilityChange(object s, EventArgs e)
        {
           vm.IsBusy = true;

            var layout = (StackLayout)s;
            var grid = (Grid)layout.Children[0];
            var groupLabel = (Label)grid.Children[1];
 
            var list = vm.StorageUnitsGrouped.Where(g => g.Key == groupLabel.Text).ToList();
            // list[0] throws if no visible group has the label's key.
            if (list[0].Count() != 0)
            {
               list[0].StateIcon = "collapsedicon.png";
                var groupIn = vm.StorageUnitsGroupedCopy.Where(g => g.Key == groupLabel.Text).ToList();
                groupIn[0].Clear();
                groupIn[0].AddRange(list[0]);
                list[0].Clear();
            }
            else if (list[0].Count() == 0)
            {
                list[0].StateIcon = "expandedicon.png";
                var AllList = vm.StorageUnitsGroupedCopy.Where(g => g.Key == groupLabel.Text).ToList();
                foreach (var AllUnit in AllList[0])
                {
                     list[0].Add(AllUnit);
                }
            }
           
            vm.IsBusy = false;

        }

    }
}
