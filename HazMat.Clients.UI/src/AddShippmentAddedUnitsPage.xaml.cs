/*
 * Code-behind for a Xamarin.Forms page that lists storage units grouped by waste and lets the user
 * mark units as moving onto a shipment, using a select-all switch, one switch per group and one
 * switch per unit. The switch handlers use the static Globals flags and each group's
 * changeChildren flag so that a change made in code does not re-enter the handler for the other
 * level. countSelected keeps the select-all switch in step with the number of moving units. A
 * group is collapsed by moving its units into a same-keyed group in the matching Copy collection
 * and expanded by moving them back, so the selection handlers read the copy whenever the visible
 * group is empty. The handlers read the vm field directly, which the second constructor sets.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Windows.Input;
using Xamarin.Forms;
using HazMat.Clients.Portable;
using HazMat.Utils.Helpers;
using HazMat.DataObjects;
using HazMatDLL;
using HazMat.Utils;
using MvvmHelpers;

namespace HazMat.Clients.UI.Pages.HazMat
{
	public partial class AddShippmentAddedUnitsPage : ContentPage
	{
		/// <summary>
		/// Set by the second constructor; otherwise filled lazily from BindingContext the first
		/// time ViewModel is read.
		/// </summary>
		AddShipmentViewModel vm;

		AddShipmentViewModel ViewModel
		{
			get
			{
				// Caches the cast on first access; if BindingContext is not an
				// AddShipmentViewModel the cast yields null and the next access tries again.
				return vm ?? (vm = BindingContext as AddShipmentViewModel);
			}
		}

		/// <summary>
		/// Static, so the collapsed state of the on-shipment list carries over to later instances
		/// of this page; false means expanded, so the first press collapses.
		/// </summary>
		private static bool CollapsedState;
		/// <summary>
		/// True until the first shipmentIDChange completes, so only the first population asks the
		/// view model to sync.
		/// </summary>
		private bool NeedsSync;
		private static bool ToAddCollapsedState;
		private List<string> BtnOptions;
		private Storage_Xref_Waste lastChanged;
		/// <summary>
		/// Static counter that groupSelectedChanged uses to swallow a platform-dependent number of
		/// group toggle events after OnSelectedChanged clears changeChildren.
		/// </summary>
		private static int unitsChanging = 0;
		private string Last;
		public ICommand SelectedChange { get; set; }
		public ICommand GroupChange { get; set; }

		public AddShippmentAddedUnitsPage()
		{
			NeedsSync = true;
			BtnOptions = new List<string> { Localize.GetString("Batch"), Localize.GetString("Unit"), Localize.GetString("Zone") };
			Last = "";
			InitializeComponent();
			Icon = (FileImageSource)Device.OnPlatform("list.png", "", "");
			// Leaves 200 units for surrounding chrome on iOS and Android and none on Windows
			// Phone; with a screen height of 640 the layout asks for 440.
			mainLayout.HeightRequest = App.ScreenHeight - Device.OnPlatform(200, 200, 0);
		}

		/// <summary>
		/// Chains to the parameterless constructor first, so the XAML is loaded before the binding
		/// context is set.
		/// </summary>
		public AddShippmentAddedUnitsPage(ref AddShipmentViewModel vm) : this()
		{
			this.vm = vm;
			BindingContext = vm;
			Padding = new Thickness(Device.OnPlatform(iOS: 10, Android: 10, WinPhone: 0), 20, Device.OnPlatform(iOS: 10, Android: 10, WinPhone: 0), 5);
			this.ValidateTheParameters();
		}

		/// <summary>
		/// async void, so the constructor does not wait: the shipping ID lookup finishes after
		/// construction and the caller never sees its result.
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
		}

		public void OnResume()
		{
			UpdatePage();
		}
		/// <summary>
		/// The flag is cleared only after the await, so a second change that arrives before
		/// population ends also passes true.
		/// </summary>
		private async void shipmentIDChange(object s, EventArgs e)
		{
			await this.vm.ExecutePopulateStorageUnitsAsync(NeedsSync);
			NeedsSync = false;
		}

		private void SelectAllChange(object s, EventArgs e)
		{
			this.vm.IsBusy = true;
			Switch selectAll = (Switch)s;
			Globals.canTriggerChildren = false;
			Globals.canTriggerParent = false;
			// All three flags are cleared so the group and unit handlers that fire as
			// IsMovingGroup and IsMoving change below return at once; they are restored after the
			// loop.
			Globals.updateCount = false;
			// Determine if we Select or Deselect all the units
			// By checking the state of the topmost toggle and seeing
			// if its being change to Active or inactive.
			foreach (GroupedStorageUnitCollection<string, Storage_Xref_Waste> group in vm.StorageUnitsToAddGrouped)
			{
				if (group.IsMovingGroup != selectAll.IsToggled)
				{
					// Leaves the group ready to push its state onto its units once the Globals
					// flags are restored.
					group.changeChildren = true;
					group.IsMovingGroup = selectAll.IsToggled;
					Globals.canTriggerChildren = false;
					Globals.canTriggerParent = false;

					// A collapsed group is empty, so its units are taken from the copy with the
					// same key; setting IsMoving there keeps the selection when the group is
					// expanded again.
					GroupedStorageUnitCollection<string, Storage_Xref_Waste> units = group.Count() == 0 ? vm.StorageUnitsToAddGroupedCopy.Where(g => g.Key == group.Key).FirstOrDefault() : group;
					foreach (Storage_Xref_Waste unit in units)
					{
						if (unit.IsMoving != selectAll.IsToggled)
						{
							unit.IsMoving = selectAll.IsToggled;
						}
					}
				}
			}

			Globals.canTriggerParent = true;
			Globals.canTriggerChildren = true;
			Globals.updateCount = true;
			this.vm.IsBusy = false;
		}

		private void groupSelectedChanged(object s, EventArgs e)
		{
			if (!Globals.canTriggerParent)
				return;

			this.vm.IsBusy = true;
			Switch sData = (Switch)s;
			GroupedStorageUnitCollection<string, Storage_Xref_Waste> values = (GroupedStorageUnitCollection<string, Storage_Xref_Waste>)sData.BindingContext;
			if(values == null)
			{
				vm.IsBusy = false;
				return;
			}
			// A false changeChildren marks a group toggle made in code by OnSelectedChanged. That
			// event is swallowed, and changeChildren is reset to true after 1 such event on iOS
			// and Android or 2 on Windows Phone, so later user toggles reach the units again.
			if(!values.changeChildren)
			{
				// according to the Tester bool may not be dependable.  adding a counter slows things a little bit, but
				// does seem to fix the issue where its not set right all the time
				unitsChanging++;
				if(unitsChanging >= Device.OnPlatform(1, 1, 2))
				{
					unitsChanging = 0;
					values.changeChildren = true;

				}
				vm.IsBusy = false;
				return;
			}
			// The switch sits in a StackLayout inside the header Grid, whose second child is the
			// group label; the group is looked up by that label text, so this depends on the
			// header template layout.
			Grid parent = (Grid)((StackLayout)sData.Parent).Parent;
			Label groupLabel = (Label)parent.Children[1];
			GroupedStorageUnitCollection<string, Storage_Xref_Waste> actualValues = (from g in vm.StorageUnitsToAddGrouped where g.Key == groupLabel.Text select g).FirstOrDefault();

			// Empty means collapsed; the units then live in the copy collection.
			if (actualValues.Count() == 0)
			{
				actualValues = (from g in vm.StorageUnitsToAddGroupedCopy where g.Key == groupLabel.Text select g).FirstOrDefault();
			}
			// determine if we need to move all the units or all but 1 vs. none
			foreach (Storage_Xref_Waste unit in actualValues)
			{
				if (unit.IsMoving != sData.IsToggled)
				{
					unit.UpdateParent = false;
					unit.IsMoving = sData.IsToggled;
				}
			}

			// save off how many are selected
			if (Globals.updateCount)
				countSelected();
			vm.IsBusy = false;
		}
		private void OnSelectedChanged(object s, EventArgs e)
		{
			if (!Globals.canTriggerChildren)
				return;
			
			this.vm.IsBusy = true;
			Switch sData = (Switch)s;

			if (sData.BindingContext == null)
			{
				this.vm.IsBusy = false;
				return;
			}
			Storage_Xref_Waste unit = (Storage_Xref_Waste)((Switch)s).BindingContext;
			GroupedStorageUnitCollection<string, Storage_Xref_Waste> actualValues = null;

			// determine which group we are changing.  the default or non default
			if (unit.HZ_Waste == "" || unit.HZ_Waste == null)
			{
				GroupedStorageUnitCollection<string, Storage_Xref_Waste> itemExist = (from g in vm.StorageUnitsToAddGrouped where g.Key == "No Last Waste" select g).FirstOrDefault();

				// A count of zero means the group is collapsed, so the copy holds its units.
				if(itemExist.Count == 0)
				{
					actualValues = (from g in vm.StorageUnitsToAddGroupedCopy where g.Key == "No Last Waste" select g).FirstOrDefault();
				}
				else
				{
					actualValues = itemExist;
				}
			}
			else
			{
				GroupedStorageUnitCollection<string, Storage_Xref_Waste> itemExist = (from g in vm.StorageUnitsToAddGrouped where g.Key == unit.HZ_Description + " (" + unit.HZ_Waste + ")" select g).FirstOrDefault();
				if(itemExist.Count == 0)
				{
					actualValues = (from g in vm.StorageUnitsToAddGroupedCopy where g.Key == unit.HZ_Description + " (" + unit.HZ_Waste + ")" select g).FirstOrDefault();
				}
				else
				{
					actualValues = itemExist;
				}
			}

			// When every unit in the group is moving, the group switch is turned on; otherwise an
			// on group switch is turned off. changeChildren is cleared first in both cases so
			// groupSelectedChanged does not push the group state back onto the units. With 3 units
			// of which 2 are moving, an on group switch goes off while the 2 units stay on.
			if (((from u in actualValues.ToList() where u.IsMoving == true select u).ToList()).Count() == actualValues.Count)
			{
				if (!actualValues.IsMovingGroup)
				{
					// tell the parent not to trigger this change, because it'll just end up calling this method
					// over and over again.
					actualValues.changeChildren = false;
					actualValues.IsMovingGroup = true;
				}
			}
			else
			{
				// in this case, we are selecting a child that is in a group that is already
				// toggled true.  we first must unselect the parent toggle.  Which we do at this point.
				if (actualValues.IsMovingGroup)
				{
					// tell the parent not toggle me.
					actualValues.changeChildren = false;
					lastChanged = unit;
					actualValues.IsMovingGroup = false;

				}
			}

			countSelected();
			this.vm.IsBusy = false;
		}

		/// <summary>
		/// Counts moving units across all groups, reading the copy for collapsed groups, and
		/// compares that number with the total in StorageUnitsToAdd. The returned string is always
		/// empty.
		/// </summary>
		private string countSelected()
		{
			// Save number of items total
			int total = (from i in vm.StorageUnitsToAdd select i).Count();

			//check to see how many are added to the selected list
			int numAddedToShipment = 0;
			GroupedStorageUnitCollection<string, Storage_Xref_Waste> actualValues;
			foreach (var group in vm.StorageUnitsToAddGrouped)
			{
				if(group.Count() == 0)
				{
					// Needs a copy group with the same key; indexing an empty list throws.
					actualValues = vm.StorageUnitsToAddGroupedCopy.Where(g => g.Key == group.Key).ToList()[0];
				}
				else
				{
					actualValues = group;
				}

				int addedToShipment = (from u in actualValues.ToList() where u.IsMoving == true select u).Count();
				numAddedToShipment += addedToShipment;
			}

			// check it agains total number of items. when not equal to total of the items, toggle off the selected all switch
			selectAll.Toggled -= SelectAllChange;
			// With 5 units in total, 5 moving turns the switch on and 4 moving turns it off.
			if (numAddedToShipment == total)
			{
				if (!selectAll.IsToggled)
				{
					selectAll.IsToggled = true;
				}
			}
			else if (selectAll.IsToggled)
			{
				selectAll.IsToggled = false;
			}
			selectAll.Toggled += SelectAllChange;
			return "";
		}

		/// <summary>
		/// Expanding refills each empty on-shipment group from its copy. Collapsing replaces each
		/// non-empty group's copy with its current units, then empties the group. The button text
		/// names the next action.
		/// </summary>
		private void allGroupVisibilityChange(object s, EventArgs e)
		{
			Button sender = (Button)s;
			vm.IsBusy = true;

			if (CollapsedState == true)
			{
				sender.Text = Localize.GetString("Collapse_All");
				foreach (GroupedStorageUnitCollection<string, Storage_Xref_Waste> group in vm.StorageUnitsOnShipmentGrouped)
				{
					group.StateIcon = "expandedicon.png";
					if (group.Count() == 0)
					{
						foreach (Storage_Xref_Waste unit in vm.StorageUnitsOnShipmentGroupedCopy.Where(g => g.Key == group.Key).FirstOrDefault())
						{
							group.Add(unit);
						}
					}
				}
			}
			else if (CollapsedState == false)
			{
				sender.Text = Localize.GetString("Expand_All");
				foreach (GroupedStorageUnitCollection<string, Storage_Xref_Waste> group in vm.StorageUnitsOnShipmentGrouped)
				{
					group.StateIcon = "collapsedicon.png";
					if (group.Count() != 0)
					{
						GroupedStorageUnitCollection<string, Storage_Xref_Waste> existing_Group = vm.StorageUnitsOnShipmentGroupedCopy.Where(sn => sn.Key == group.Key).FirstOrDefault();
						existing_Group.Clear();
						existing_Group.AddRange(group);
						group.Clear();
					}
				}
			}
			// Flipped after the loop, so the static flag records whether the list is now
			// collapsed.
			CollapsedState = !CollapsedState;
			vm.IsBusy = false;
		}

		/// <summary>
		/// Same as allGroupVisibilityChange but on the to-add lists.
		/// </summary>
		private void allToAddGroupVisibilityChange(object s, EventArgs e)
		{
			Button sender = (Button)s;
			vm.IsBusy = true;

			if (ToAddCollapsedState == true)
			{
				sender.Text = Localize.GetString("Collapse_All");
				foreach (GroupedStorageUnitCollection<string, Storage_Xref_Waste> group in vm.StorageUnitsToAddGrouped)
				{
					group.StateIcon = "expandedicon.png";
					if (group.Count() == 0)
					{
						foreach (Storage_Xref_Waste unit in vm.StorageUnitsToAddGroupedCopy.Where(g => g.Key == group.Key).FirstOrDefault())
						{
							group.Add(unit);
						}
					}
				}
			}

			// A separate if rather than else-if, but neither branch changes ToAddCollapsedState,
			// so only one branch runs.
			if (ToAddCollapsedState == false)
			{
				sender.Text = Localize.GetString("Expand_All");
				foreach (GroupedStorageUnitCollection<string, Storage_Xref_Waste> group in vm.StorageUnitsToAddGrouped)
				{
					group.StateIcon = "collapsedicon.png";
					if (group.Count() != 0)
					{
						GroupedStorageUnitCollection<string, Storage_Xref_Waste> existing_Group = vm.StorageUnitsToAddGroupedCopy.Where(sn => sn.Key == group.Key).FirstOrDefault();
						existing_Group.Clear();
						existing_Group.AddRange(group);
						group.Clear();
					}
				}
			}

			ToAddCollapsedState = !ToAddCollapsedState;
			vm.IsBusy = false;
		}

		// this is the visibility change on the grouped items when they have children
		private void groupVisibilityChange(object s, EventArgs e)
		{
			vm.IsBusy = true;
			Grid stack = (Grid)((StackLayout)s).Children[0];
			Label groupLabel = (Label)stack.Children[1];
			List<GroupedStorageUnitCollection<string, Storage_Xref_Waste>> items = vm.StorageUnitsOnShipmentGrouped.Where(g => g.Key == groupLabel.Text).ToList();
			// items[0] throws when no on-shipment group has the label text. A group with units is
			// collapsed by moving them into the copy; an empty group is expanded from it.
			if (items[0].Count > 0)
			{
				items[0].StateIcon = "collapsedicon.png";
				List<GroupedStorageUnitCollection<string, Storage_Xref_Waste>> itemsToUpdate = vm.StorageUnitsOnShipmentGroupedCopy.Where(g => g.Key == groupLabel.Text).ToList();
				itemsToUpdate[0].Clear();
				itemsToUpdate[0].AddRange(items[0]);
				items[0].Clear();
			}
			else if (items[0].Count() == 0)
			{
				items[0].StateIcon = "expandedicon.png";
				foreach (Storage_Xref_Waste unit in vm.StorageUnitsOnShipmentGroupedCopy.Where(g => g.Key == groupLabel.Text).ToList()[0])
				{
					items[0].Add(unit);
				}
			}
			vm.IsBusy = false;
		}

		// this is the visibilty change on the units to add
		private void toAddGroupVisibilityChange(object s, EventArgs e)
		{
			vm.IsBusy = true;
			Grid stack = (Grid)((StackLayout)s).Children[0];
			Label groupLabel = (Label)stack.Children[1];
			List<GroupedStorageUnitCollection<string, Storage_Xref_Waste>> items = vm.StorageUnitsToAddGrouped.Where(g => g.Key == groupLabel.Text).ToList();
			if (items[0].Count > 0)
			{
				items[0].StateIcon = "collapsedicon.png";
				List<GroupedStorageUnitCollection<string, Storage_Xref_Waste>> itemsToUpdate = vm.StorageUnitsToAddGroupedCopy.Where(g => g.Key == groupLabel.Text).ToList();
				itemsToUpdate[0].Clear();
				itemsToUpdate[0].AddRange(items[0]);
				items[0].Clear();
			}
			else if (items[0].Count() == 0)
			{
				items[0].StateIcon = "expandedicon.png";
				foreach (Storage_Xref_Waste unit in vm.StorageUnitsToAddGroupedCopy.Where(g => g.Key == groupLabel.Text).ToList()[0])
				{
					items[0].Add(unit);
				}
			}
			vm.IsBusy = false;

		}
	}
}
