/*
 * Tabbed page where the user picks storage units and a target zone, then moves the units. The
 * display-name constructor creates one MoveWasteViewModel, shares it with both child tabs and
 * loads the pickers. The Done toolbar item runs moveWaste. moveWaste collects the units flagged
 * IsMoving, checks that there is a selection and a target zone, asks for confirmation, tries to
 * attach a GPS fix and calls vm.MoveUnits. It then shows the returned messages and, on success,
 * refreshes the unit list. Each return after the busy check posts "Move_SetFocus_UnitToMove"
 * through MessagingCenter, with Globals.App as the sender.
 */
using System;
using System.Collections.Generic;
using System.Linq;

using Xamarin.Forms;
using Xamarin.Forms.PlatformConfiguration;
using Xamarin.Forms.PlatformConfiguration.AndroidSpecific;

using HazMat.Clients.Portable;
using HazMat.Utils.Helpers;
using HazMat.DataObjects;
using HazMat.DataObjects.HelperObjects;

using Application = Xamarin.Forms.Application;

namespace HazMat.Clients.UI.Pages.HazMat
{
	class MoveWasteNavigationPage : Xamarin.Forms.TabbedPage
	{
		MoveWasteViewModel vm;
		MoveWasteViewModel ViewModel
		{
			// Lazily takes the view model from BindingContext when vm has not been assigned.
			get { return vm ?? (vm = BindingContext as MoveWasteViewModel); }
		}

		string msg = "";
		public MoveWasteNavigationPage()
		{
			// Globals.App is set here because moveWaste later sends MessagingCenter messages with
			// it as the sender.
			Globals.App = (Xamarin.Forms.Application)App.current;

			var toolBarItem = new ToolbarItem
			{
				Text = Localize.GetString("LABEL_Done"),
				Command = new Command(() =>
				{
					moveWaste();
				})
			};
			var moveButton = toolBarItem;
			// Device.OnPlatform takes iOS, Android and Windows Phone values in that order, so only
			// Windows Phone gets the icon.
			moveButton.Icon = Device.OnPlatform("", "", "move.png");
			ToolbarItems.Add(moveButton);
		}

		public MoveWasteNavigationPage(string displayName, List<HZP_MobileMenusAppletDetails> appParams) : this ()
		{
			Title = displayName;
			BindingContext = this.vm = new MoveWasteViewModel(Navigation, appParams);
			UpdatePage();
			// Both tabs receive the same view model by reference, so selections made on either tab
			// are seen by moveWaste.
			Children.Add(new MoveWasteBasicPage(ref vm));
			Children.Add(new MoveWasteContentPage(ref vm));
			vm.LoadPickersCommand.Execute(false);
		}
		protected override void OnAppearing()
		{
			base.OnAppearing();
			if (Device.RuntimePlatform == Device.Android)
			{
				// While this page is shown, the soft keyboard resizes the layout; OnDisappearing
				// switches back to Pan.
				Application.Current.On<Android>().UseWindowSoftInputModeAdjust(WindowSoftInputModeAdjust.Resize);
			}
			UpdatePage();
		}
		protected override void OnDisappearing()
		{
			base.OnDisappearing();
			if (Device.RuntimePlatform == Device.Android)
			{
				Application.Current.On<Android>().UseWindowSoftInputModeAdjust(WindowSoftInputModeAdjust.Pan);
			}
		}

		void UpdatePage()
		{
			bool b = false;
			if ((ViewModel?.StorageUnits?.Count ?? 0) == 0 || b)
			{

			}
		}


		async void moveWaste()
		{
			// Ignores Done taps while a move is already in progress.
			if (vm.IsBusy)
				return;

			// First check to see if the user selected something.

			var planningObject = new List<Storage_Xref_Waste>();
			foreach (GroupedStorageUnitCollection<string, Storage_Xref_Waste> group in vm.StorageUnitsGrouped)
			{
				var originalGroup = group;
				// An empty group in StorageUnitsGrouped falls back to the group with the same key
				// in StorageUnitsGroupedCopy, which must contain such a group.
				if (group.Count == 0)
				{
					originalGroup = vm.StorageUnitsGroupedCopy.Where(g => g.Key == group.Key).ToList()[0];
				}

				planningObject.AddRange(originalGroup.Where(su => su.IsMoving));
			}

			vm.MovedUnits = planningObject;

			if (planningObject.Count <= 0)
			{
				vm.IsBusy = false;
				await DisplayAlert("", Localize.GetString("At_Least_One_Storage_Unit_is_Required"), Localize.GetString("Ok"));
				MessagingCenter.Send((Application)Globals.App, "Move_SetFocus_UnitToMove", 0);

				return;
			}

			if (vm.ToZoneObject == null)
			{
				vm.IsBusy = false;
				await DisplayAlert("", Localize.GetString("Target_Zone_Required"), Localize.GetString("Ok"));
				MessagingCenter.Send((Application)Globals.App, "Move_SetFocus_UnitToMove", 0);
				return;
			}

			// The message is chosen by direction: from this device to a zone, to this device only,
			// or otherwise a plain zone move. Each message is filled with the unit count and,
			// where relevant, the zone description.
			if (vm.moveUnits.gbDeviceNameIsFromZone && !vm.moveUnits.gbDeviceNameIsToZone)
			{
				msg = String.Format(Localize.GetString("Move_X_Units_From_This_Device_To_Zone_Y"), planningObject.Count, vm.moveUnits.ToZoneObject.HZ_Description);
			}
			else if (!vm.moveUnits.gbDeviceNameIsFromZone && vm.moveUnits.gbDeviceNameIsToZone)
			{
				msg = String.Format(Localize.GetString("Move_X_Units_To_This_Device"), planningObject.Count);

			}
			else
			{
				msg = String.Format(Localize.GetString("Move_X_Unit_to_Zone_Y"), planningObject.Count, vm.moveUnits.ToZoneObject.HZ_Description );
			}

			if (!await DisplayAlert("", msg, Localize.GetString("Yes"), Localize.GetString("No")))
			{
				vm.IsBusy = false;
				MessagingCenter.Send((Application)Globals.App, "Move_SetFocus_UnitToMove", 0);
				return;
			}

			vm.IsBusy = true;

			try
			{
				// Waits up to one second for a position; if that fails, the exception is swallowed
				// and the move goes ahead without setting GPS.
				Plugin.Geolocator.Abstractions.Position position = await Globals.location.GetPositionAsync(TimeSpan.FromMilliseconds(1000));
				vm.moveUnits.GPS = position.Latitude + "," + position.Longitude;
			}
			catch (Exception ex)
			{

			}
			bool successful = false;
			var messages = await vm.MoveUnits();

			vm.IsBusy = false;
			// Every returned message is shown in turn, with a 100 ms pause between them. A single
			// message of Type 0 is enough to treat the move as successful.
			if (messages.Count > 0)
			{
				foreach (Msg_Action msg_action in messages)
				{
					if (msg_action.Type == 0) successful = true;

					await DisplayAlert("", msg_action.Message, Localize.GetString("Ok"));
					await System.Threading.Tasks.Task.Delay(100);
				}
			}

			if (successful)
			{
				// user was successfully moved. Set the user zone so that it would be correct for future moves from the User Move Button
				if (vm.moveUnits.gbMoveUserWithUnit)
				{
					Globals.user.HZ_Zone = vm.ToZoneObject.HZ_Zone;
				}
				if (vm.moveUnits.gbDeviceNameIsToZone && !vm.moveUnits.gbDeviceNameIsFromZone)
				{
					// if moving to this device only then don't clear the target zone field.

				}
				else
				{
					vm.ToZoneObject = null;
				}


				// Move was successful. ReFilter the screen
				if (vm.FilterBy == 0 || vm.FilterBy == 2)
				{
					// When filtering by storage unit or all units then refilter.
					// if filtering by Use Barcode Xref don't filter as the source id of any units are not known.
					var filterProperties = false;
					await vm.ExecuteFilterStorageUnitsAsync(filterProperties);
				}
				else
				{
					// Get rid of any of the units on the screen
					vm.StorageUnits.ReplaceRange(new MvvmHelpers.ObservableRangeCollection<Storage_Xref_Waste>());
				}
					
				// Sorting and SyncCreated run after either refresh branch.
				vm.SortUnits();
				vm.SyncCreated();
			}

			vm.IsBusy = false;

			MessagingCenter.Send((Application)Globals.App, "Move_SetFocus_UnitToMove", 0);
		}
	}
}
