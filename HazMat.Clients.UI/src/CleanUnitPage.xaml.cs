/*
 * Lets the user scan or type a storage unit identifier, shows the matching units grouped by last
 * waste, and lets them pick units to clean one at a time, by group or all at once. The Done
 * toolbar item confirms the selection and sends it through the view model. Collapsing a group
 * moves its units into the same-keyed group in StorageUnitsGroupedCopy and empties the visible
 * group, so most methods read the copy whenever a visible group is empty. The switch handlers use
 * the static Globals flags and each group's changeChildren flag so that a switch set from code
 * does not start the opposite handler again.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using System.Windows.Input;

using Xamarin.Forms;
using Xamarin.Forms.Xaml;

using HazMat.Clients.Portable;
using HazMat.Utils.Helpers;
using HazMat.DataObjects;
using HazMat.DataObjects.HelperObjects;

using Plugin.Geolocator;
using MvvmHelpers;

namespace HazMat.Clients.UI.Pages.HazMat
{
	[XamlCompilation(XamlCompilationOptions.Compile)]
	public partial class CleanUnitPage : ContentPage
	{
		private CleanUnitViewModel vm;
		private bool NeedsSync = false;
		public ICommand SelectedChange { get; set; }
		public ICommand GroupChange { get; set; }
		/// <summary>
		/// Static, so the state is shared by all instances of the page; false means groups are
		/// shown expanded, and allGroupVisibilityChange flips it on every call.
		/// </summary>
		private static bool CollapsedState = false;
		/// <summary>
		/// Holds the last scanned id so that scanning the same id twice in a row is ignored; it is
		/// reset to "" after a successful clean.
		/// </summary>
		private string Last = "";

		private Storage_Xref_Waste lastChanged = null;
		/// <summary>
		/// Static count of group switch events that were held back; groupSelectedChanged uses it to
		/// decide when to re-arm changeChildren.
		/// </summary>
		private static int unitsChanging = 0;

		/// <summary>
		/// Uses vm when it is set, otherwise takes the view model from BindingContext and keeps it.
		/// </summary>
		CleanUnitViewModel ViewModel => vm ?? (vm = BindingContext as CleanUnitViewModel);

		public CleanUnitPage():base()
		{
			InitializeComponent();
			var save = new ToolbarItem
			{
				Text = Localize.GetString("LABEL_Done"),
				Command = new Command(() =>
				{
					cleanUnits();
				})
			};
			save.Icon = (FileImageSource)Device.OnPlatform<string>(
				Android: "",
				iOS: "",
				WinPhone: "clean.png"
			);
			ToolbarItems.Add(save);
			// Takes 100 off the screen height on Android and iOS, and nothing on WinPhone.
			mainLayout.HeightRequest = App.ScreenHeight - Device.OnPlatform<int>(Android: 100, iOS: 100, WinPhone: 0);
		}

		public CleanUnitPage(string displayName, List<HZP_MobileMenusAppletDetails> appParams) : this()
		{
			Title = displayName;
			// this() has already run, so the toolbar item and layout height are set before the
			// binding context.
			BindingContext = vm = new CleanUnitViewModel(Navigation, appParams);
			moveFrom.Text = "";
			UpdatePage();
			moveFrom.Focus();
		}

		protected async override void OnAppearing()
		{
			base.OnAppearing();
			await Task.Delay(3000);
			moveFrom.Focus();
		}

		void UpdatePage()
		{
			bool update = false;

			// update is never set to true, so the filter is applied only when there are no storage
			// units yet.
			if ((ViewModel?.StorageUnits?.Count ?? 0) == 0 || update)
			{
				ViewModel.Filter = moveFrom.Text.Trim().ToUpper();
			}
		}
		public void OnResume()
		{
			UpdatePage();
		}

		private async void sourceChanged(object s, QRCodeData qrCode)
		{
			// Ignores scans that report an error or have no input value.
			if (!String.IsNullOrWhiteSpace(qrCode.ErrorMessage) || String.IsNullOrWhiteSpace(qrCode.OriginalInputValue)) return;

			var ID = qrCode.OriginalInputValue;
			if (!string.IsNullOrWhiteSpace(qrCode.UnitID))
				ID = qrCode.UnitID;
			// A decoded UnitID wins over the raw input, and the id is trimmed and upper-cased, so
			// " ab12 " becomes "AB12".
			var id = ID.Trim().ToUpper();

			if (id == Last)
				return;

			moveFrom.Text = id;
			Last = moveFrom.Text;
			ViewModel.Filter = moveFrom.Text.Trim().ToUpper();
			await vm.ExecuteFilterStorageUnitsAsync(NeedsSync);
			NeedsSync = false;

			// A shipped date is shown in place of the not-found message when both could apply.
			if (vm.DateTimeShipped != null)
			{
				var message = string.Format(Localize.GetString("Container_Shipped_On_X"), vm.DateTimeShipped.Value.ToString("dd-MMM-yyyy  HH:mm"));
				await DisplayAlert("", message, Localize.GetString("Ok"));
			}
			else if (vm.NoSessionsFound)
			{
				await DisplayAlert("", Localize.GetString("Unit_does_not_exist"), Localize.GetString("Ok"));
			}

			// Clears the entry for the next scan, and countSelected brings the select-all switch
			// in line with the new list.
			moveFrom.Text = "";
			countSelected();

			await Task.Delay(200);
			moveFrom.Focus();
		}

		private void textChanged(object s, EventArgs e)
		{
		}

		private void SelectAllChange(object s, EventArgs e)
		{
			vm.IsBusy = true;
			var obj = (Switch)s;

			// With these flags off, the group and unit switch handlers return at once while this
			// loop sets their switches.
			Globals.canTriggerChildren = false;
			Globals.canTriggerParent = false;
			Globals.updateCount = false;
			foreach (GroupedStorageUnitCollection<string, Storage_Xref_Waste> group in vm.StorageUnitsGrouped)
			{
				if(group.IsMovingGroup != obj.IsToggled)
				{
					group.changeChildren = true;
					group.IsMovingGroup = obj.IsToggled;
					Globals.canTriggerChildren = false;
					Globals.canTriggerParent = false;
					// A collapsed group is empty, so its units are read from the matching group in
					// the copy.
					foreach (Storage_Xref_Waste unit in (group.Count == 0 ? vm.StorageUnitsGroupedCopy.Where(g => g.Key == group.Key).FirstOrDefault() : group))
					{
						if(unit.IsMoving != obj.IsToggled)
							unit.IsMoving = obj.IsToggled;
					}
				}
			}
			Globals.canTriggerParent = true;
			Globals.canTriggerChildren = true;
			Globals.updateCount = true;
			vm.IsBusy = false;
		}

		private void groupSelectedChanged(object s, EventArgs e)
		{
			if (!Globals.canTriggerParent) return;
			vm.IsBusy = true;
			
			var obj = (Switch)s;
			var group = (GroupedStorageUnitCollection<string, Storage_Xref_Waste>)obj.BindingContext;

			if (group == null)
			{
				vm.IsBusy = false;
				return;
			}

			// changeChildren is false when OnSelectedChanged set the group switch itself, so the
			// units are left alone; on Android and iOS the first such event re-arms the group, on
			// WinPhone the second does.
			if (!group.changeChildren)
			{
				unitsChanging++;
				if (unitsChanging >= Device.OnPlatform<int>(Android: 1, iOS: 1, WinPhone: 2))
				{
					unitsChanging = 0;
					group.changeChildren = true;
				}
				vm.IsBusy = false;
				return;
			}

			// Relies on the template: the switch sits in a StackLayout inside a Grid whose second
			// child is the label holding the group key.
			var parent = (Grid)((StackLayout)obj.Parent).Parent;
			var groupLabel = (Label)parent.Children[1];

			var actual = vm.StorageUnitsGrouped.Where(g => g.Key == groupLabel.Text)
											   .FirstOrDefault();

			if(actual.Count() == 0)
			{
				actual = vm.StorageUnitsGroupedCopy.Where(g => g.Key == groupLabel.Text)
												   .FirstOrDefault();
			}
			foreach (Storage_Xref_Waste unit in actual)
			{
				if (unit.IsMoving != obj.IsToggled)
				{
					unit.UpdateParent = false;
					unit.IsMoving = obj.IsToggled;
				}
			}
			// updateCount is false during select-all, which skips the per-group recount.
			if (Globals.updateCount)
			{
				countSelected();
			}
			vm.IsBusy = false;
		}

		private void OnSelectedChanged(object s, EventArgs e)
		{
			if (!Globals.canTriggerChildren) return;
			vm.IsBusy = true;

			var obj = (Switch)s;
			if (obj.BindingContext == null)
			{
				vm.IsBusy = false;
				return;
			}

			var unit = (Storage_Xref_Waste)obj.BindingContext;

			GroupedStorageUnitCollection<string, Storage_Xref_Waste> actual = null;
			// Builds the key of the unit's group: "No Last Waste" when HZ_Waste is empty or null,
			// otherwise for example "Acid (W1)" from HZ_Description "Acid" and HZ_Waste "W1".
			if(unit.HZ_Waste == "" || unit.HZ_Waste == null)
			{
				var temp = vm.StorageUnitsGrouped.Where(g => g.Key == "No Last Waste").FirstOrDefault();
				if (temp.Count == 0)
				{
					actual = vm.StorageUnitsGroupedCopy.Where(g => g.Key == "No Last Waste").FirstOrDefault();
				}
				else
				{
					actual = temp;
				}
			}
			else {
				var temp = vm.StorageUnitsGrouped.Where(g => g.Key == unit.HZ_Description + " (" + unit.HZ_Waste + ")").FirstOrDefault();
				if(temp.Count == 0)
				{
					actual = vm.StorageUnitsGroupedCopy.Where(g => g.Key == unit.HZ_Description + " (" + unit.HZ_Waste + ")").FirstOrDefault();
				}
				else
				{
					actual = temp;
				}
				
			}
			
			// The group switch turns on when every unit in it is moving, and off when any unit is
			// not; changeChildren is set false first so groupSelectedChanged does not push that
			// value back to the units.
			if (actual.Where(u => u.IsMoving).ToList().Count() == actual.Count())
			{
				if (!actual.IsMovingGroup)
				{
					actual.changeChildren = false;
					actual.IsMovingGroup = true;
				}
			}
			else if(actual.IsMovingGroup)
			{
				actual.changeChildren = false;
				lastChanged = unit;
				actual.IsMovingGroup = false;
			}

			countSelected();
			vm.IsBusy = false;
		}

		/// <summary>
		/// Adds up the moving units of every group, reading collapsed groups from the copy, and
		/// turns select-all on only when that sum equals StorageUnits.Count; the returned string is
		/// always empty.
		/// </summary>
		private string countSelected()
		{
			var totalCount = vm.StorageUnits.Count();
			int totActual = 0;
		
			foreach (GroupedStorageUnitCollection<string, Storage_Xref_Waste> group in vm.StorageUnitsGrouped)
			{
				GroupedStorageUnitCollection<string, Storage_Xref_Waste> actual;
				if (group.Count == 0)
				{
					actual = vm.StorageUnitsGroupedCopy.Where(g => g.Key == group.Key).ToList()[0];
				}
				else
				{
					actual = group;
				}
				var actualCount = actual.Where(u => u.IsMoving).ToList().Count();
				totActual += actualCount;
			}
			// The handler is detached while IsToggled is set, so that SelectAllChange does not run
			// and toggle every unit.
			selectAll.Toggled -= SelectAllChange;
			if (totActual == totalCount)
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

			// When collapsed, each empty group is refilled from the copy; otherwise each non-empty
			// group's units are copied out and the visible group is cleared.
			if (CollapsedState)
			{
				exColBtn.Text = Localize.GetString("Collapse_All");
				foreach(GroupedStorageUnitCollection<string, Storage_Xref_Waste> group in vm.StorageUnitsGrouped)
				{
					group.StateIcon = "expandedicon.png";
					if(group.Count() == 0)
					{
						foreach(Storage_Xref_Waste wg in vm.StorageUnitsGroupedCopy.Where(g => g.Key == group.Key).FirstOrDefault())
						{
							group.Add(wg);
						}
					}
				}
			}
			else if(!CollapsedState)
			{
				exColBtn.Text = Localize.GetString("Expand_All");
				foreach (GroupedStorageUnitCollection<string, Storage_Xref_Waste> group in vm.StorageUnitsGrouped)
				{	
					group.StateIcon = "collapsedicon.png";
					if (group.Count() != 0)
					{
						var temp = vm.StorageUnitsGroupedCopy.Where(g => g.Key == group.Key).FirstOrDefault();

						// Replaces the copy's contents with the visible units, so the copy keeps
						// their latest switch states.
						temp.Clear();
						temp.AddRange(group);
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
			var box = (StackLayout)s;
			var parent = (Grid)box.Children[0];
			var groupLabel = (Label)parent.Children[1];
			var actual = vm.StorageUnitsGrouped.Where(g => g.Key == groupLabel.Text).ToList();
			// A non-empty group is collapsed and an empty one expanded; the check inside the else
			// always holds.
			if (actual[0].Count() != 0)
			{
				actual[0].StateIcon = "collapsedicon.png";
				var temp = vm.StorageUnitsGroupedCopy.Where(g => g.Key == groupLabel.Text).ToList();
				temp[0].Clear();
				temp[0].AddRange(actual[0]);
				actual[0].Clear();
			}
			else
			{
				if (actual[0].Count() == 0)
				{
					actual[0].StateIcon = "expandedicon.png";
					foreach (Storage_Xref_Waste su in vm.StorageUnitsGroupedCopy.Where(g => g.Key == groupLabel.Text).ToList()[0])
					{
						actual[0].Add(su);
					}
				}
			}
			vm.IsBusy = false;
		}

		private async void cleanUnits()
		{
			// Stops a second run while the page is busy, for example after a double tap.
			if (vm.IsBusy) return;

			try
			{
				vm.IsBusy = true;
				List<Storage_Xref_Waste> cleanUnits = new List<Storage_Xref_Waste>();

				foreach (GroupedStorageUnitCollection<string, Storage_Xref_Waste> group in vm.StorageUnitsGrouped)
				{
					GroupedStorageUnitCollection<string, Storage_Xref_Waste> actual;
					if (group.Count == 0)
					{
						actual = vm.StorageUnitsGroupedCopy.Where(g => g.Key == group.Key).ToList()[0];
					}
					else
					{
						actual = group;
					}
					cleanUnits.AddRange(actual.Where(su => su.IsMoving));
				}

				// The selection is stored on the view model before the user is asked to confirm.
				vm.CleanUnits = cleanUnits;

				if (cleanUnits.Count <= 0)
				{
					vm.IsBusy = false;
					await DisplayAlert("", Localize.GetString("At_Least_One_Storage_Unit_is_Required"), Localize.GetString("Ok"));
					return;
				}

				var message = Localize.GetString("Clean_X_Unit");
				if (!await DisplayAlert("", string.Format(message, cleanUnits.Count), Localize.GetString("Yes"),Localize.GetString("No")))
				{
					vm.IsBusy = false;
					return;
				}

				vm.IsBusy = true;

				try
				{
					// Waits at most one second for a position; any failure is ignored and the
					// clean goes ahead without GPS.
					var position = await Globals.location.GetPositionAsync(TimeSpan.FromMilliseconds(1000));
					vm.cleanUnits.GPS = position.Latitude + "," + position.Longitude;
				}
				catch (Exception)
				{
				}

				bool successful = false;
				var result = await vm.PerformCleanUnits();

				vm.IsBusy = false;

				// Each result message is shown in turn, and a single OK result marks the run as
				// successful.
				if (result.Count > 0)
				{
					foreach (var t in result)
					{

						if (t.Type == (int)Msg_Action_Types.OK)
						{
							successful = true;
						}
						await DisplayAlert("", t.Message, Localize.GetString("Ok"));

						await Task.Delay(100);

					}
				}

				if (successful)
				{
					// After a success the unit list is emptied and re-sorted, and Last is cleared
					// so the same unit can be scanned again.
					vm.StorageUnits.ReplaceRange(new ObservableRangeCollection<Storage_Xref_Waste>());
					vm.SortUnits();
					Last = "";
				}

				// A sync is also created when some transactions failed but at least one succeeded.
				if (successful || vm.thereWasAnErrorButatLeastOneTransactionWasSuccessful)
					vm.SyncCreated();
			}
			catch (Exception)
			{
			}
			finally
			{
				// Runs after any exception, which the catch drops, so the page is never left busy.
				vm.IsBusy = false;
			}
		}
	}
}
