/*
 * Shows storage units grouped by waste and lets the user mark units to combine through three
 * levels of switches: select-all, one per group, and one per unit. A collapsed group is emptied in
 * StorageUnits_XRef_Waste_Grouped and its units are parked in the same-keyed group of
 * StorageUnits_XRef_Waste_GroupedCopy, so every handler that meets an empty group reads the copy
 * instead. The Globals.canTriggerChildren, canTriggerParent and updateCount flags, plus each
 * group's changeChildren flag, stop a switch change made in code from cascading back through the
 * other handlers. countSelected totals the marked units and brings the select-all switch into
 * line.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;
using MvvmHelpers;
using HazMat.DataObjects;
using HazMat.Clients.Portable;
using HazMat.Utils.Helpers;

namespace HazMat.Clients.UI.Pages.HazMat
{
	public partial class CombineSourceContentPage : ContentPage
	{
		CombineViewModel vm;
		/// <summary>
		/// Static, so the expanded or collapsed state is shared by every instance of this page;
		/// true means the groups are collapsed.
		/// </summary>
		static bool CollapsedState = false;
        Storage_Xref_Waste lastChanged = null;
        /// <summary>
        /// Static counter used by groupSelectedChanged to absorb Toggled events that a group switch
        /// raises after a unit change.
        /// </summary>
        static int unitsChanging = 0;

		public CombineSourceContentPage ()
		{
			InitializeComponent ();
			// Device.OnPlatform takes the iOS, Android and Windows Phone values in that order, so
			// only iOS gets an icon.
			this.Icon = (FileImageSource)Device.OnPlatform ("list.png", "", "");
			this.Padding = new Thickness(Device.OnPlatform(10, 10,0), 20, Device.OnPlatform(10, 10, 0), 5);
			mainLayout.HeightRequest = App.ScreenHeight - Device.OnPlatform (200, 200, 0);

			MessagingCenter.Unsubscribe<Xamarin.Forms.Application, Int32> (Globals.App, "ToggleOff_SelectAll");
			// Unsubscribing first matters because the subscriber is always Globals.App, so only
			// the most recently built page keeps a handler for this message.
			MessagingCenter.Subscribe<Xamarin.Forms.Application, Int32> (Globals.App, "ToggleOff_SelectAll", ToggleOff_SelectAll);
		}

		void ToggleOff_SelectAll(Xamarin.Forms.Application App, Int32 action)
		{
			selectAll.IsToggled = false;
		}

		public CombineSourceContentPage(ref CombineViewModel vm):this()
		{
			this.vm = vm;
			this.BindingContext = vm;
		}

		protected override void OnAppearing()
		{
			base.OnAppearing ();
		}

		public void OnResume()
		{
		}

		/// <summary>
		/// Turns every group switch and every unit switch to the select-all value with the trigger
		/// flags off, so the per-group and per-unit handlers return at once instead of recounting
		/// for each change.
		/// </summary>
		void SelectAllChange(Object s, EventArgs e)
		{
			vm.IsBusy = true;
			Switch selectAllSwitch = (Switch)s;
            Globals.canTriggerChildren = false;
            Globals.canTriggerParent = false;
            Globals.updateCount = false;
			foreach (GroupedStorageUnitCollection<String, Storage_Xref_Waste> group in vm.StorageUnits_XRef_Waste_Grouped) {
				if (group.IsMovingGroup != selectAllSwitch.IsToggled) {
					// Set before IsMovingGroup so that, if the group handler does run, it pushes
					// the value down to the units.
					group.changeChildren = true;
                    group.IsMovingGroup = selectAllSwitch.IsToggled;
                    Globals.canTriggerChildren = false;
                    Globals.canTriggerParent = false;
					// A collapsed group is empty, so its units are taken from the copy with the
					// same key.
					foreach (Storage_Xref_Waste unit in (group.Count == 0 ? vm.StorageUnits_XRef_Waste_GroupedCopy.Where (g => g.Key == group.Key).FirstOrDefault () : group)) {
						if (unit.IsMoving != selectAllSwitch.IsToggled) {
                            unit.IsMoving = selectAllSwitch.IsToggled;
						}
					}
				}
			}
			// Triggers are turned back on only when groups exist.
			Globals.canTriggerParent = vm.StorageUnits_XRef_Waste_Grouped != null && vm.StorageUnits_XRef_Waste_Grouped.Count > 0;
			Globals.canTriggerChildren = vm.StorageUnits_XRef_Waste_Grouped != null && vm.StorageUnits_XRef_Waste_Grouped.Count > 0;
			Globals.updateCount = true;
			countSelected ();
			vm.IsBusy = false;
		}

        void groupSelectedChanged (Object s, EventArgs e)
        {
        	// Stays off while SelectAllChange is applying bulk changes.
        	if (!Globals.canTriggerParent)
        		return;
            vm.IsBusy = true;
            Switch onToggle = (Xamarin.Forms.Switch)s;
            GroupedStorageUnitCollection<String, Storage_Xref_Waste> changedStorageGroup = (GroupedStorageUnitCollection<String, Storage_Xref_Waste>)onToggle.BindingContext;
            if (changedStorageGroup == null) {
                vm.IsBusy = false;
                return;
            }

            // changeChildren is false when OnSelectedChanged set this group switch. The event is
            // swallowed rather than pushed back to the units. After the threshold (1 on iOS and
            // Android, 2 on the third platform), the flag is reset so a later user toggle cascades
            // again.
            if (!changedStorageGroup.changeChildren) {
                unitsChanging++;
                if (unitsChanging >= Device.OnPlatform(1, 1, 2)) {
                    unitsChanging = 0;
                    changedStorageGroup.changeChildren = true;
                }
                vm.IsBusy = false;
                return;
            }

            // Finds the group key by walking the visual tree: the switch sits in a StackLayout
            // inside a Grid whose second child is the key label, so a change to that layout breaks
            // the lookup.
            Grid outerLayout = (Grid)(onToggle.Parent as StackLayout).Parent;
            Label groupLabel = (Label)outerLayout.Children [1];
            GroupedStorageUnitCollection<String, Storage_Xref_Waste> storeToUpdate = vm.StorageUnits_XRef_Waste_Grouped.Where (g => g.Key == groupLabel.Text).FirstOrDefault ();
            if (storeToUpdate == null) {
                vm.IsBusy = false;
                return;
            }
            // An empty group is collapsed; its units are in the copy.
            if (storeToUpdate.Count() == 0)
                storeToUpdate = vm.StorageUnits_XRef_Waste_GroupedCopy.Where (g => g.Key == groupLabel.Text).FirstOrDefault ();
            foreach (Storage_Xref_Waste u in storeToUpdate) {
                if (u.IsMoving != onToggle.IsToggled) {
                    u.UpdateParent = false;
                    u.IsMoving = onToggle.IsToggled;
                }
            }
            if (Globals.updateCount)
                countSelected ();
            vm.IsBusy = false;
        }

		void OnSelectedChanged(Object s, EventArgs e)
		{
        	// Disabled while SelectAllChange is running.
        	if (!Globals.canTriggerChildren)
        		return;
            vm.IsBusy = true;
            Switch onToggled = (Xamarin.Forms.Switch)s;
			if (onToggled.BindingContext == null) {
				vm.IsBusy = false;
				return;
			}

			Storage_Xref_Waste unit = (Storage_Xref_Waste)onToggled.BindingContext;
            GroupedStorageUnitCollection<String, Storage_Xref_Waste> group = null;
			// Rebuilds the group key from the unit: an empty or null HZ_Waste maps to "No Last
			// Waste", otherwise a description of "Acid" and a waste of "D002" give "Acid (D002)".
			var mainGoup = unit.HZ_Waste == "" || unit.HZ_Waste == null ? vm.StorageUnits_XRef_Waste_Grouped.Where (g => g.Key == "No Last Waste").FirstOrDefault(): vm.StorageUnits_XRef_Waste_Grouped.Where (g => g.Key == unit.HZ_Description + " (" + unit.HZ_Waste + ")").FirstOrDefault();
            if (mainGoup!=null && mainGoup?.Count == 0) {
                group = vm.StorageUnits_XRef_Waste_GroupedCopy.Where (g => g.Key == (unit.HZ_Waste == "" || unit.HZ_Waste == null ? "No Last Waste": unit.HZ_Description + " (" + unit.HZ_Waste + ")")).FirstOrDefault();
			}
            else
                group = mainGoup;

            // When every unit in the group is marked, the group switch is turned on; otherwise it
            // is turned off. changeChildren is cleared first so groupSelectedChanged does not
            // overwrite the units.
            if ((from u in @group.ToList ().Where(u=>u.IsMoving) select u).Count () == group.Count) {
                if (!group.IsMovingGroup) {
                    group.changeChildren = false;
                    group.IsMovingGroup = true;
                }
            }
            else {
                if (group.IsMovingGroup) {
                    group.changeChildren = false;
                    lastChanged = unit;
                    group.IsMovingGroup = false;
                }
            }
            countSelected ();
            vm.IsBusy = false;
        }

		String countSelected()
		{
			// Total of all units in the flat list, used to decide whether select-all should show
			// as on. For example, 5 units with 5 marked turns it on, and 4 marked turns it off.
			int counterTemp = vm.StorageUnits_XRef_Waste.Count();
			int counterToCombine = 0;
			foreach (GroupedStorageUnitCollection<String, Storage_Xref_Waste> group in vm.StorageUnits_XRef_Waste_Grouped) {
				GroupedStorageUnitCollection<String, Storage_Xref_Waste> zz;
				if (group.Count == 0) {
					// Collapsed groups are counted from the copy, so hidden marks are still
					// included.
					zz = vm.StorageUnits_XRef_Waste_GroupedCopy.Where (g => g.Key ==group.Key).ToList()[0];
				} else
					zz = group;
				int counterInternal = (from u in zz.ToList().Where(u=>u.IsMoving) select u).Count ();
				counterToCombine = counterToCombine + counterInternal;
			}
			vm.Unit_Counter_ToCombine = counterToCombine;

			// Detached while the switch is set in code, so SelectAllChange does not rerun and
			// re-mark every unit.
			selectAll.Toggled -= SelectAllChange;
			if (counterToCombine == counterTemp) {
				if (!selectAll.IsToggled)
					selectAll.IsToggled = true;
			} else if (selectAll.IsToggled)
				selectAll.IsToggled = false;
			selectAll.Toggled += SelectAllChange;
			return "";
		}

		void allGroupVisibilityChange (Object s, EventArgs e)
		{
			vm.IsBusy = true;
            // Expanding refills each empty group from its copy; collapsing first replaces the
            // copy's contents with the visible units and then empties the visible group.
            if (CollapsedState) {
				exColBtn.Text = Localize.GetString ("Collapse_All", "Collapse All");
				foreach (GroupedStorageUnitCollection<String, Storage_Xref_Waste> group in vm.StorageUnits_XRef_Waste_Grouped) {
					group.StateIcon = "expandedicon.png";
					if (group.Count () == 0) {
						foreach (Storage_Xref_Waste unit in vm.StorageUnits_XRef_Waste_GroupedCopy.Where (g => g.Key == group.Key).FirstOrDefault()) {
							group.Add (unit);
						}
					}
				}
			} else if (!CollapsedState) {
				exColBtn.Text = Localize.GetString ("Expand_All", "Expand All");
				foreach (GroupedStorageUnitCollection<String, Storage_Xref_Waste> group in vm.StorageUnits_XRef_Waste_Grouped) {
					group.StateIcon = "collapsedicon.png";
					if (group.Count () != 0) {
						GroupedStorageUnitCollection<String, Storage_Xref_Waste> editGroup = vm.StorageUnits_XRef_Waste_GroupedCopy.Where(g => g.Key == group.Key).FirstOrDefault ();
						editGroup.Clear ();
						editGroup.AddRange (group);
						group.Clear ();
					}
				}
			}
			CollapsedState = !CollapsedState;
			vm.IsBusy = false;
		}

		void groupVisibilityChange(Object s, EventArgs e)
		{
			vm.IsBusy = true;
			// The tapped sender is the group header: its first child Grid holds the key label at
			// index 1.
			StackLayout mainGroup = (StackLayout)s;
			Grid outerLayout = (Grid)mainGroup.Children [0];
			Label groupLabel = (Xamarin.Forms.Label)outerLayout.Children [1];
			List<GroupedStorageUnitCollection<String, Storage_Xref_Waste>> grouping = vm.StorageUnits_XRef_Waste_Grouped.Where (g => g.Key == groupLabel.Text).ToList ();
            // A non-empty group is collapsed by moving its units into the copy; an empty one is
            // expanded by adding the copy's units back, and the copy keeps them.
            if (grouping [0].Count != 0) {
                grouping [0].StateIcon = "collapsedicon.png";
				List<GroupedStorageUnitCollection<String, Storage_Xref_Waste>> editGroup = vm.StorageUnits_XRef_Waste_GroupedCopy.Where(g => g.Key == groupLabel.Text).ToList ();
                editGroup [0].Clear ();
                editGroup [0].AddRange (grouping[0]);
                grouping[0].Clear ();
            }
            else if (grouping[0].Count()==0)
            {
                grouping[0].StateIcon = "expandedicon.png";
                List<GroupedStorageUnitCollection<String, Storage_Xref_Waste>> editGroup = vm.StorageUnits_XRef_Waste_GroupedCopy.Where(g => g.Key == groupLabel.Text).ToList ();
                foreach (Storage_Xref_Waste unit in editGroup [0])
                        grouping[0].Add (unit);
            }
			vm.IsBusy = false;
		}
	}
}
