/*
 * A tabbed page for adding storage units to a shipment, with three child pages that all share one
 * AddShipmentViewModel. The Done toolbar item runs moveWaste, which gathers the units marked as
 * moving and checks that there is at least one unit and a chosen shipment. It then asks the user
 * to confirm, tries to attach a GPS fix, calls MoveUnits and shows each result message. After a
 * success it clears the shipment state. While the page is shown on Android, the soft keyboard
 * resizes the window; when the page hides, it pans instead.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Threading.Tasks;
using HazMat.DataObjects;
using HazMat.DataObjects.HelperObjects;
using Xamarin.Forms;
using Xamarin.Forms.PlatformConfiguration.AndroidSpecific;
using Plugin.Geolocator.Abstractions;
using HazMat.Utils.Helpers;
using HazMat.Clients.Portable;
using MvvmHelpers;

namespace HazMat.Clients.UI.Pages.HazMat
{
	class AddShipmentNavigationPage : Xamarin.Forms.TabbedPage
	{
		/// <summary>
		/// Set only by the two-argument constructor, which passes it by ref to each child page.
		/// </summary>
		AddShipmentViewModel vm;

		public AddShipmentNavigationPage ()
		{
			var toolbarItem = new ToolbarItem { Text = Localize.GetString("LABEL_Done"), Command = new Command(() =>
			{
				moveWaste();
			})};
			// OnPlatform takes iOS, Android and WinPhone values in that order, so only the third
			// platform gets an icon here.
			toolbarItem.Icon = (FileImageSource)Device.OnPlatform<string>("", "", "add.png");
			ToolbarItems.Add(toolbarItem);
		}
		public AddShipmentNavigationPage (string displayName, List<HZP_MobileMenusAppletDetails> appParams) : this()
		{
			Title = displayName;
			vm = new AddShipmentViewModel(Navigation ,appParams);

			Children.Add (new AddShippmentBasicPage (ref vm));
			Children.Add (new AddShippmentAddedUnitsPage (ref vm));
			Children.Add (new AddShippmentExistingUnitsPage (ref vm));

			vm.LoadPickersCommand.Execute(false);

		}

		protected override void OnAppearing ()
		{
			base.OnAppearing ();

			if (Device.RuntimePlatform == Device.Android)
				Xamarin.Forms.Application.Current.On<Xamarin.Forms.PlatformConfiguration.Android>().UseWindowSoftInputModeAdjust(Xamarin.Forms.PlatformConfiguration.AndroidSpecific.WindowSoftInputModeAdjust.Resize);
		}


		protected override void OnDisappearing ()
		{
			base.OnDisappearing ();
			if (Device.RuntimePlatform == Device.Android)
				Xamarin.Forms.Application.Current.On<Xamarin.Forms.PlatformConfiguration.Android>().UseWindowSoftInputModeAdjust(Xamarin.Forms.PlatformConfiguration.AndroidSpecific.WindowSoftInputModeAdjust.Pan);
		}
		async void moveWaste()
		{
			// Ignores repeated taps while a move is already running.
			if (vm.IsBusy)
				return;

			try{
				vm.IsBusy = true;

				List<Storage_Xref_Waste> AllUnits = new List<Storage_Xref_Waste>();
				foreach (GroupedStorageUnitCollection<string, Storage_Xref_Waste> group in vm.StorageUnitsToAddGrouped) {
					GroupedStorageUnitCollection<string, Storage_Xref_Waste> groupToUse;
					// An empty group falls back to the group with the same key in the copy. If no
					// key matches, indexing [0] throws, and the outer catch shows that error.
					if (group.Count == 0) {
						groupToUse = vm.StorageUnitsToAddGroupedCopy.Where (g => g.Key == group.Key).ToList () [0];
					} else
						groupToUse = group;
					AllUnits.AddRange (groupToUse.Where (su => su.IsMoving));
				}

				vm.ShipmentUnits = AllUnits;

				// IsBusy is reset before each alert so the page is not left busy while the user
				// reads it.
				if (AllUnits.Count <= 0) {
					vm.IsBusy = false;
					await DisplayAlert ("", Localize.GetString ("At_Least_One_Storage_Unit_is_Required"), Localize.GetString ("Ok"));
					return;
				}

				if (vm.ShippingIDsObject == null) {
					vm.IsBusy = false;
					await DisplayAlert ("", Localize.GetString ("Shipment_Required"), Localize.GetString ("Ok"));
					return;
				}

				var message = Localize.GetString ("Add_X_Units_to_Shipment_Y");
				// The message is formatted with the unit count as {0} and the shipment description
				// as {1}. Answering No cancels the move without changing anything.
				if (!await DisplayAlert ("", string.Format(message, AllUnits.Count, vm.ShippingIDsObject.getDescription (-1)), Localize.GetString ("Yes"), Localize.GetString ("No"))) {
					vm.IsBusy = false;
					return;
				}

				vm.IsBusy = true;
				try{
				// Waits at most one second for a position. Any failure is swallowed, so the move
				// still goes ahead and GPS keeps its earlier value.
				var myPos = await Globals.location.GetPositionAsync(TimeSpan.FromMilliseconds (1000));
				vm.shipmentObject.GPS = string.Concat(myPos.Latitude.ToString(), ",",myPos.Longitude.ToString() );
				}catch(Exception){

				}
				bool successful = false;
				List<Msg_Action> results;
				results = await vm.MoveUnits();
				vm.IsBusy = false;

				if (results.Count > 0) {
					foreach (Msg_Action msgAction in results) {
						// Any single message of Type 0 counts as a success, even if other messages
						// in the list report errors.
						if (msgAction.Type == 0)
							successful = true;
						await DisplayAlert ("", msgAction.Message, Localize.GetString ("Ok"));
						await Task.Delay (100);

					}
				}
				if (successful) {
					vm.ShippingIDsObject = null;
					vm.StorageUnitsOnShipment.ReplaceRange (new ObservableRangeCollection<Storage_Xref_Waste> ());
					vm.StorageUnitsToAdd.ReplaceRange (new ObservableRangeCollection<Storage_Xref_Waste> ());
					vm.SortToAddUnits ();
					vm.SortUnits ();
				}

				// Sync also runs when the view model flags a partial success, even though the
				// lists were not cleared.
				if (successful || vm.thereWasAnErrorButatLeastOneTransactionWasSuccessful)
					vm.SyncCreated ();

				vm.IsBusy = false;
			}catch(Exception ex){
				await DisplayAlert ("", ex.Message, Localize.GetString ("Ok"));
				
			}finally{
				// Runs even after an exception, so the page never stays busy.
				vm.IsBusy = false;
			}
		}
	}
}
