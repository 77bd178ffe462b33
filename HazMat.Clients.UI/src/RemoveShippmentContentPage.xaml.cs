/*
 * Binds to a RemoveShipmentViewModel and drives the move switches for each storage unit, for each
 * waste group and for select-all, along with collapsing and expanding groups. To collapse a group,
 * its units are moved into the group with the same key in StorageUnitsGroupedCopy and the visible
 * group is cleared. Expanding copies them back, so every handler that needs a collapsed group's
 * units reads the copy instead. Setting a switch in code fires its Toggled handler again, so the
 * static Globals flags and each group's changeChildren stop those events from cascading. The
 * handlers read the vm field, which the ref constructor sets.
 */
using System;
using HazMat.Clients.Portable;
using Xamarin.Forms;
using Syncfusion.SfAutoComplete.XForms;
using HazMat.Utils.Helpers;
using HazMat.DataObjects;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.Linq;
using System.Windows.Input;

namespace HazMat.Clients.UI.Pages.HazMat
{
	public partial class RemoveShippmentContentPage : ContentPage
    {
        RemoveShipmentViewModel vm;

        public ICommand SelectedChange { get; set; }
        public ICommand GroupChange { get; set; }

		/// <summary>
		/// Static, so it is shared by every instance of this page. When true, the next
		/// expand/collapse-all press expands.
		/// </summary>
		private static bool CollapsedState = false;

		/// <summary>
		/// Falls back to the BindingContext when the field was never assigned.
		/// </summary>
		private RemoveShipmentViewModel ViewModel => vm ?? (vm = BindingContext as RemoveShipmentViewModel);

		private Storage_Xref_Waste lastChanged = null;
		/// <summary>
		/// Static count of group Toggled events that arrived while changeChildren was false. At 1
		/// on iOS and Android, or 2 on the third platform, it resets and re-arms changeChildren.
		/// </summary>
		private static int unitsChanging = 0;

		List<string> BtnOptions = new List<string>() { Localize.GetString("Batch"), Localize.GetString("Unit"), Localize.GetString("Zone") };
		string Last = "";

		public RemoveShippmentContentPage() 
		{            
			InitializeComponent();

			// Only iOS gets a tab icon.
			this.Icon = (FileImageSource)Device.OnPlatform("list.png","","");

            // Subtracts 200 on iOS and Android and nothing on the third platform.
            mainLayout.HeightRequest = App.ScreenHeight - Device.OnPlatform(200, 200, 0);
        }

		public RemoveShippmentContentPage (ref RemoveShipmentViewModel vm) : this()
		{
			this.vm = vm;
			BindingContext = vm;
            Padding = new Thickness(Device.OnPlatform(10, 10, 0), 20, Device.OnPlatform(10, 10, 0), 5);
            ValidateTheParameters();
		}

        /// <summary>
        /// The constructor does not await this, so the page finishes constructing before the
        /// shipping ID is applied. It does nothing when gsSHIPPINGID is null.
        /// </summary>
        async void ValidateTheParameters()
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

        public void OnResume()
        {
        }

		/// <summary>
		/// Reloads the storage units whenever the shipment ID changes.
		/// </summary>
		async void shipmentIDChange (object s, EventArgs e)
		{
            await vm.ExecutePopulateStorageUnitsAsync(false);
		}

		void SelectAllChange(object s, EventArgs e) 
		{
			this.vm.IsBusy = true;
			Switch selected = (Switch)s;
            // Clearing all three flags makes groupSelectedChanged and OnSelectedChanged return
            // early for the switches set below. They also stop the count update, and everything is
            // re-enabled at the end.
            Globals.canTriggerChildren = false;
            Globals.canTriggerParent = false;
            Globals.updateCount = false;
			foreach (var group in vm.StorageUnitsGrouped)
			{
				if (group.IsMovingGroup != selected.IsToggled)
				{
                    group.changeChildren = true;
                    group.IsMovingGroup = selected.IsToggled;
                    Globals.canTriggerChildren = false;
                    Globals.canTriggerParent = false;
					// A collapsed group is empty, so its units come from the copy. If the copy has
					// no group with this key, the empty group itself is used and nothing changes.
					var units = group.Count == 0
						? (vm.StorageUnitsGroupedCopy.Where(g => g.Key == group.Key).FirstOrDefault() ?? group)
						: group;
					foreach (var unit in units)
					{
						if (unit.IsMoving != selected.IsToggled)
						{
							unit.IsMoving = selected.IsToggled;
						}
					}
				}
			}
            Globals.canTriggerParent = true;
            Globals.canTriggerChildren = true;
            Globals.updateCount = true;
            this.vm.IsBusy = false;
		}

		/// <summary>
		/// Pushes a group switch's new value down to all of that group's units.
		/// </summary>
		void groupSelectedChanged(object s, EventArgs e) 
		{
            if(!Globals.canTriggerParent)
            {
                return;
            }
			this.vm.IsBusy = true;
			Switch selected = (Switch)s;
			var group = (GroupedStorageUnitCollection<string, Storage_Xref_Waste>)selected.BindingContext;
			if (group == null)
			{
				this.vm.IsBusy = false;
				return;
			}
			// A false changeChildren means OnSelectedChanged set this switch only to match its
			// units. The units must not be rewritten then, because that would undo the user's
			// single change.
			if (!group.changeChildren){
				unitsChanging++;
                if(unitsChanging >= Device.OnPlatform(1,1,2))
                {
                    unitsChanging = 0;
                    group.changeChildren = true;
                }
				this.vm.IsBusy = false;
				return;
			}
			// Walks up from the switch to its parent StackLayout and then to that layout's parent
			// Grid. The Grid's second child is the label holding the group key, so this depends on
			// the XAML layout.
			var grid = (Grid)((StackLayout)selected.Parent).Parent;
            var groupLabel = (Label)grid.Children[1];
            var currentGroup = vm.StorageUnitsGrouped.Where(g => g.Key == groupLabel.Text).FirstOrDefault();
            if (currentGroup.Count() == 0)
            {
                currentGroup = vm.StorageUnitsGroupedCopy.Where(g => g.Key == groupLabel.Text).FirstOrDefault();
            }
			foreach (var unit in currentGroup)
			{
				if (unit.IsMoving != selected.IsToggled)
				{
                    unit.UpdateParent = false;
                    unit.IsMoving = selected.IsToggled;
				}
			}
            // This is false during select-all, which sets every switch itself.
            if (Globals.updateCount)
            {
                countSelected();
            }
			this.vm.IsBusy = false;
		}

		/// <summary>
		/// Keeps a group switch in step after one unit's switch changes. The switch is turned on
		/// only when every unit in the group is moving.
		/// </summary>
		void OnSelectedChanged (object s, EventArgs e) 
		{
            if (!Globals.canTriggerChildren)
            {
                return;
            }
			this.vm.IsBusy = true;
			Switch sw = (Switch) s;
			if ((sw.BindingContext == null))
			{
				this.vm.IsBusy = false;
				return;
			}
			var unit = (Storage_Xref_Waste)sw.BindingContext;
            GroupedStorageUnitCollection<string, Storage_Xref_Waste> group = null;
			// Units with an empty or null HZ_Waste belong to "No Last Waste". For the others the
			// key is description plus waste, e.g. "Acetone" and "D001" give "Acetone (D001)".
			if (unit.HZ_Waste == "" || unit.HZ_Waste == null)
            {
					var noLastWaste = vm.StorageUnitsGrouped.Where(g => g.Key == "No Last Waste").FirstOrDefault();
					if (noLastWaste.Count == 0){
						group = vm.StorageUnitsGroupedCopy.Where(g => g.Key == "No Last Waste").FirstOrDefault();
					} else {
						group = noLastWaste;
					}
			} else {
				var o = vm.StorageUnitsGrouped.Where (g => g.Key == unit.HZ_Description + " (" + unit.HZ_Waste + ")").FirstOrDefault ();
					if (o.Count == 0){
						group = vm.StorageUnitsGroupedCopy.Where(g => g.Key == unit.HZ_Description + " (" + unit.HZ_Waste + ")").FirstOrDefault();
			} else {
						group = o;
					}
			}
			if (group.Where (u => u.IsMoving).ToList ().Count () == group.Count) {
				if (group.IsMovingGroup != true) {
                    // Setting changeChildren false first makes the resulting group Toggled event
                    // leave the units alone.
                    group.changeChildren = false;
					group.IsMovingGroup = true;
                        
				}
			} else {
				if (group.IsMovingGroup) {
                    group.changeChildren = false;
                    lastChanged = unit;
					group.IsMovingGroup = false;
				} 
			}
			countSelected ();
			this.vm.IsBusy = false;
		}

		/// <summary>
		/// Counts moving units across all groups, reading collapsed groups from the copy, and
		/// compares the total with vm.StorageUnits. With 5 units and 5 moving, select-all turns on;
		/// with 4 moving, it turns off.
		/// </summary>
		private string countSelected()
		{
			int unitCount = vm.StorageUnits.Count();
			int selectedCount = 0;
			foreach (var group in vm.StorageUnitsGrouped)
			{
                GroupedStorageUnitCollection<string, Storage_Xref_Waste> comparableGroup;
                if (group.Count == 0)
                {
                    comparableGroup = vm.StorageUnitsGroupedCopy.Where(g => g.Key == group.Key).ToList()[0];
                }
                else
                {
                    comparableGroup = group;
                }
				int count = (from u in comparableGroup where u.IsMoving select u).ToList().Count;
				selectedCount+=count;
			}
            // The handler is detached while selectAll is set. Otherwise the change would run
            // SelectAllChange and rewrite every unit.
            selectAll.Toggled -= SelectAllChange;
            if (selectedCount == unitCount)
            {
                if (!selectAll.IsToggled)
                {
                    selectAll.IsToggled = true;
                }

            } else {
                if (selectAll.IsToggled)
                {
                    selectAll.IsToggled = false;
                }
            }
            selectAll.Toggled += SelectAllChange;
			return "";
		}

		/// <summary>
		/// Expands or collapses every group, depending on CollapsedState, and flips the button text
		/// to the opposite action.
		/// </summary>
		void allGroupVisibilityChange (object s, EventArgs e) 
		{
			this.vm.IsBusy = true;
			if (CollapsedState == true) {
				exColBtn.Text = Localize.GetString("Collapse_All");
				foreach (var group in vm.StorageUnitsGrouped) {
					group.StateIcon = "expandedicon.png";
					if (group.Count() == 0){
						foreach (var u in (vm.StorageUnitsGroupedCopy.Where(g => g.Key == group.Key)).FirstOrDefault()){
							group.Add(u);
						}	
					}
				}
			} else if (CollapsedState == false) {
				exColBtn.Text = Localize.GetString("Expand_All");
				foreach (var group in vm.StorageUnitsGrouped) {
					group.StateIcon = "collapsedicon.png";
					if (group.Count () != 0){
						// The copy is refilled before the visible group is cleared, so it holds
						// the current units and their IsMoving values when the group is expanded
						// again.
						var newGroup = (vm.StorageUnitsGroupedCopy.Where(g => g.Key == group.Key)).FirstOrDefault();
						newGroup.Clear();
						newGroup.AddRange (group, NotifyCollectionChangedAction.Add);
							group.Clear ();
					}
				}
			}
			CollapsedState = !CollapsedState;
			this.vm.IsBusy = false;
		}

		/// <summary>
		/// Toggles one group when its header StackLayout is tapped. The group key comes from the
		/// label that is the second child of the header's first Grid. An empty group is treated as
		/// collapsed and is expanded; this does not change CollapsedState.
		/// </summary>
		void groupVisibilityChange (object s, EventArgs e) 
		{
			this.vm.IsBusy = true;
			var stackLayout = (StackLayout)s;
			var currentGrid = (Grid)stackLayout.Children[0];
			var label = (Label)currentGrid.Children[1];
			var group = (from g in vm.StorageUnitsGrouped where g.Key == label.Text select g).ToList ();
			if (group [0].Count () != 0) {
					group [0].StateIcon = "collapsedicon.png";
					var clearGroup = (from g in vm.StorageUnitsGroupedCopy where g.Key == label.Text select g).ToList ()[0];
					clearGroup.Clear();
					clearGroup.AddRange (group[0], NotifyCollectionChangedAction.Add);
					group[0].Clear();
			} else if (group [0].Count() == 0) {
					group [0].StateIcon = "expandedicon.png";
					var restoreGroup = 
                        (from g in vm.StorageUnitsGroupedCopy where g.Key == label.Text 
                         select g).ToList()[0];
					foreach (var u in restoreGroup){
						group [0].Add (u);
					}
			}
			vm.IsBusy = false;
		}
	}
}
