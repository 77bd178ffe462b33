/*
 * Drives a page that lists waste storage containers in keyed groups, with a switch on each
 * container, on each group header and on a select-all control. The toggle handlers pass selection
 * changes between these levels. Static flags in Globals and a per-group changeChildren flag stop a
 * change from bouncing back to where it started. Collapsing a group moves its items into the group
 * with the same key in StorageUnitsGroupedCopy and empties the visible group, and expanding moves
 * them back. For that reason, the selection code reads the copy whenever a visible group is empty.
 */
using System;
using HazMat.Utils.Helpers;
using HazMat.Clients.Portable;
using Xamarin.Forms;
using System.Collections.Generic;
using System.Linq;
using HazMat.DataObjects;
using MvvmHelpers;
using System.Windows.Input;

namespace HazMat.Clients.UI.Pages.HazMat
{
	public partial class DisposeWasteContentPage : ContentPage
	{
		DisposeWasteViewModel vm;
		private DisposeWasteViewModel ViewModel => vm ?? (vm = BindingContext as DisposeWasteViewModel);

		List<string> BtnOptions;
		string Last = "";

		public ICommand SelectedChange { get; set; }
		public ICommand GroupChange { get; set; }

		public DisposeWasteContentPage()
		{
			BtnOptions = new List<string>() { Localize.GetString("Batch"), Localize.GetString("Unit"), Localize.GetString("Zone") };
			InitializeComponent();

			// Device.OnPlatform takes iOS, Android and Windows Phone values in that order, so the
			// icon and the 10-unit side padding apply only on iOS and Android.
			Icon = Device.OnPlatform("list.png", "", "");
			Padding = new Thickness(Device.OnPlatform(10, 10, 0), 20, Device.OnPlatform(10, 10, 0), 5);
			mainLayout.HeightRequest = App.ScreenHeight - Device.OnPlatform(200, 200, 0);

			// MessagingCenter keys subscriptions by subscriber and message, and the subscriber
			// here is the shared Globals.App. Unsubscribing first lets each new page replace the
			// earlier page's callback instead of adding a second one.
			MessagingCenter.Unsubscribe<Application, int>(Globals.App, "Dispose_ContentPage_Deselect_SelectAll");
			MessagingCenter.Subscribe<Application, int>(Globals.App, "Dispose_ContentPage_Deselect_SelectAll", Dispose_ContentPage_Deselect_SelectAll);
		}

		public DisposeWasteContentPage(ref DisposeWasteViewModel vm) : this()
		{
			this.vm = vm;
			BindingContext = vm;
		}

		/// <summary>
		/// Turns select-all off without cascading: SelectAllChange is detached while IsToggled
		/// changes, so no item is deselected.
		/// </summary>
		void Dispose_ContentPage_Deselect_SelectAll(Application App, int index)
		{
			selectAll.Toggled -= SelectAllChange;
			selectAll.IsToggled = false;
			selectAll.Toggled += SelectAllChange;
		}

		/// <summary>
		/// Static, so the collapse state is shared by every instance of this page. False means the
		/// groups are expanded.
		/// </summary>
		static bool CollapsedState;

		protected override void OnAppearing()
		{
			base.OnAppearing();
		}

		public void OnResume()
		{
		}

		/// <summary>
		/// Selects or deselects all storage containers
		/// </summary>
		/// <param name="s">The switch being toggled</param>
		/// <param name="e">Event args</param>
		void SelectAllChange(object s, EventArgs e)
		{
			// Clearing all three Globals flags makes OnSelectedChanged and groupSelectedChanged
			// return at once if they are raised during this loop. It also stops a recount for each
			// group, so one recount runs at the end.
			vm.IsBusy = true;

			Switch selectAllSwitch = (Switch)s;
			Globals.canTriggerChildren = false;
			Globals.canTriggerParent = false;
			Globals.updateCount = false;
			foreach (GroupedStorageUnitCollection<string, Storage_Xref_Waste> group in vm.StorageUnitsGrouped)
			{
				// Only groups whose switch differs from select-all are changed. For each one, its
				// items are found in the copy if the group is collapsed.
				if (group.IsMovingGroup != selectAllSwitch.IsToggled)
				{
					group.changeChildren = true;
					group.IsMovingGroup = selectAllSwitch.IsToggled;
					Globals.canTriggerChildren = false;
					Globals.canTriggerParent = false;
					foreach (Storage_Xref_Waste item in (group.Count == 0 ? vm.StorageUnitsGroupedCopy.Where(g => g.Key == group.Key).FirstOrDefault() : group))
					{
						if (item.IsMoving != selectAllSwitch.IsToggled)
						{
							item.IsMoving = selectAllSwitch.IsToggled;
						}
					}
				}
			}
			Globals.canTriggerParent = true;
			Globals.canTriggerChildren = true;
			Globals.updateCount = true;
			vm.refreshNumberOfContainersSelectedForDisposal();

			vm.IsBusy = false;
		}

		private void groupSelectedChanged(object s, EventArgs e)
		{
			if (!Globals.canTriggerParent)
			{
				return;
			}
			vm.IsBusy = true;
			Switch groupSwitch = (Switch)s;

			GroupedStorageUnitCollection<string, Storage_Xref_Waste> group = (GroupedStorageUnitCollection<string, Storage_Xref_Waste>)groupSwitch.BindingContext;

			if (group == null)
			{
				vm.IsBusy = false;
				return;
			}

			// changeChildren is false when OnSelectedChanged set this group switch from its items'
			// state, so the items are left as they are. The flag is re-armed after 1 event on iOS
			// and Android and after 2 events on Windows Phone. For example, on Windows Phone the
			// first event raises unitsChanging to 1 and returns, and the second resets it to 0 and
			// sets changeChildren.
			if (!group.changeChildren)
			{
				unitsChanging++;
				if (unitsChanging >= Device.OnPlatform(1, 1, 2))
				{
					unitsChanging = 0;
					group.changeChildren = true;
				}
				vm.IsBusy = false;
				return;
			}

			// Finds the group key by walking the XAML tree from the switch to its StackLayout and
			// then to the header Grid. The Grid's second child is the label holding the key, so
			// this depends on the header layout.
			Grid headerWrapper = (Grid)((StackLayout)groupSwitch.Parent).Parent;
			Label groupLabel = (Label)headerWrapper.Children[1];
			var groupview = vm.StorageUnitsGrouped.Where(g => g.Key == groupLabel.Text).FirstOrDefault();
			if (groupview.Count() == 0)
			{
				groupview = vm.StorageUnitsGroupedCopy.Where(g => g.Key == groupLabel.Text).FirstOrDefault();
			}

			foreach (Storage_Xref_Waste unit in groupview)
			{
				if (unit.IsMoving != groupSwitch.IsToggled)
				{
					unit.UpdateParent = false;
					unit.IsMoving = groupSwitch.IsToggled;
				}
			}

			// updateCount is false during select-all, which skips this per-group resync.
			if (Globals.updateCount)
				countSelected();
			vm.refreshNumberOfContainersSelectedForDisposal();
			vm.IsBusy = false;
		}

		/// <summary>
		/// On any Switch toggle
		/// </summary>
		/// <param name="s">The switch being toggled</param>
		/// <param name="e">Event args</param>
		private void OnSelectedChanged(object s, EventArgs e)
		{
			if (!Globals.canTriggerChildren)
			{
				return;
			}
			vm.IsBusy = true;
			Switch option = (Switch)s;
			if (option.BindingContext == null)
			{
				vm.IsBusy = false;
				return;
			}
			Storage_Xref_Waste unit = (Storage_Xref_Waste)option.BindingContext;

			GroupedStorageUnitCollection<string, Storage_Xref_Waste> group = null;

			// The group key is derived from the container. An empty or null HZ_Waste maps to "No
			// Last Waste"; otherwise the key is description plus waste in parentheses, so
			// "Solvent" and "W12" give "Solvent (W12)".
			if (unit.HZ_Waste == "" || unit.HZ_Waste == null)
			{
				var unitGroup = vm.StorageUnitsGrouped.Where(g => g.Key == "No Last Waste").FirstOrDefault();
				if (unitGroup.Count == 0)
				{
					group = vm.StorageUnitsGroupedCopy.Where(g => g.Key == "No Last Waste").FirstOrDefault();
				}
				else
				{
					group = unitGroup;
				}
			}
			else
			{
				var unitGroup = vm.StorageUnitsGrouped.Where(g => g.Key == unit.HZ_Description + " (" + unit.HZ_Waste + ")").FirstOrDefault();
				if (unitGroup.Count == 0)
				{
					group = vm.StorageUnitsGroupedCopy.Where(g => g.Key == unit.HZ_Description + " (" + unit.HZ_Waste + ")").FirstOrDefault();
				}
				else
				{
					group = unitGroup;
				}
			}

			// Switches the group on only when all its items are selected. For example, if 2 of 3
			// items are selected, the group is switched off. changeChildren is cleared first so
			// groupSelectedChanged does not clear the other two items.
			if (group.ToList().Where(u => u.IsMoving).ToList().Count() == group.Count)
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
			vm.refreshNumberOfContainersSelectedForDisposal();
			vm.IsBusy = false;
		}

		Storage_Xref_Waste lastChanged;
		static int unitsChanging = 0;

		/// <summary>
		/// Counts selected containers across all groups, reading the copy for collapsed ones, and
		/// compares the total with StorageUnits. Select-all is on only when all are selected, for
		/// example 5 of 5. The select-all handler is detached so that syncing the switch does not
		/// select or deselect anything. The return value is always an empty string.
		/// </summary>
		private string countSelected()
		{
			int totalCount = vm.StorageUnits.Count();
			int count = 0;
			foreach (GroupedStorageUnitCollection<string, Storage_Xref_Waste> group in vm.StorageUnitsGrouped)
			{
				GroupedStorageUnitCollection<string, Storage_Xref_Waste> viewGroup;
				if (group.Count == 0)
				{
					viewGroup = vm.StorageUnitsGroupedCopy.Where(g => g.Key == group.Key).ToList()[0];
				}
				else
				{
					viewGroup = group;
				}
				var selectedCount = viewGroup.ToList().Where(u => u.IsMoving).ToList().Count();
				count += selectedCount;
			}

			selectAll.Toggled -= SelectAllChange;
			if (count == totalCount)
			{
				if (!selectAll.IsToggled)
					selectAll.IsToggled = true;
			}
			else
			{
				if (selectAll.IsToggled)
					selectAll.IsToggled = false;
			}
			selectAll.Toggled += SelectAllChange;

			return "";
		}


		private void allGroupVisibilityChange(object s, EventArgs e)
		{
			vm.IsBusy = true;
			// When collapsed, empty groups are refilled from the copy. When expanded, each copy
			// group is replaced with the visible items before the visible group is cleared, so no
			// item is lost. The shared state is flipped afterwards.
			if (CollapsedState)
			{
				exColBtn.Text = Localize.GetString("Collapse_All");

				foreach (var group in vm.StorageUnitsGrouped)
				{
					group.StateIcon = "expandedicon.png";

					if (group.Count() == 0)
					{
						var items = vm.StorageUnitsGroupedCopy.Where(g => g.Key == group.Key).FirstOrDefault();
						foreach (var item in items)
						{
							group.Add(item);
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

					if (group.Count() != 0)
					{
						var unitsInVM = vm.StorageUnitsGroupedCopy.Where(g => g.Key == group.Key).FirstOrDefault();
						unitsInVM.Clear();
						unitsInVM.AddRange(group);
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
			// The sender is the header StackLayout, and its first child is the Grid that holds the
			// key label. This toggles only one group and leaves CollapsedState unchanged.
			Grid headerWrapper = (Grid)((StackLayout)s).Children[0];
			Label groupLabel = (Label)headerWrapper.Children[1];

			var groups = vm.StorageUnitsGrouped.Where(g => g.Key == groupLabel.Text).ToList();
			if (groups[0].Count() != 0)
			{
				groups[0].StateIcon = "collapsedicon.png";
				var items = vm.StorageUnitsGroupedCopy.Where(g => g.Key == groupLabel.Text).ToList();
				items[0].Clear();
				items[0].AddRange(groups[0]);
				groups[0].Clear();
			}
			else if (groups[0].Count() == 0)
			{
				groups[0].StateIcon = "expandedicon.png";
				var items = vm.StorageUnitsGroupedCopy.Where(g => g.Key == groupLabel.Text).ToList();
				foreach (var item in items[0])
				{
					groups[0].Add(item);
				}
			}
			vm.IsBusy = false;
		}
	}
}
