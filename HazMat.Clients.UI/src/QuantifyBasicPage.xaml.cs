/*
 * First tab of the quantify screen, bound to the QuantifyViewModel shared with its sibling tab.
 * sourceChanged handles a scanned code: it normalizes the unit id, skips repeat scans and loads
 * the unit through the view model. It rejects unknown or already shipped containers, then sets up
 * the compliance date controls, loads the source tracking ids and broadcasts the default weight
 * method. sourceTextChanged clears that state, so the next scan is processed even if it has the
 * same id.
 */
using System;

using Plugin.Permissions;
using ZXing.Net.Mobile.Forms;

using Xamarin.Forms;

using HazMat.Clients.Portable;
using HazMat.Utils.Helpers;
using HazMat.DataObjects;
using HazMat.DataObjects.HelperObjects;

namespace HazMat.Clients.UI.Pages.HazMat
{
    public partial class QuantifyBasicPage : ContentPage
    {
        QuantifyViewModel vm;
		string LastSource = "";
		public QuantifyBasicPage()
		{
			InitializeComponent();
			Icon = Device.OnPlatform("home.png", "", "");
			// Side padding is 10 on iOS and Android and 0 on Windows Phone; the layout height is
			// reduced by 200 on iOS and Android only.
			Padding = new Thickness(Device.OnPlatform(10, 10, 0), 20, Device.OnPlatform(10, 10, 0), 5);
			mainLayout.HeightRequest = App.ScreenHeight - Device.OnPlatform (200,200,0);
		}
		public QuantifyBasicPage(ref QuantifyViewModel vm) : this()
		{
			this.vm = vm;
			BindingContext = vm;
			// Initial visibility depends only on gbPROMPTFORWASTEDATE; sourceChanged narrows it
			// once a unit is known.
			ValidateTheParameters();
		}

        protected override void OnAppearing()
        {
            base.OnAppearing();
		}
		public void OnResume()
		{
		}
		private async void ValidateTheParameters()
		{
			if(vm.quantifyWaste.gbPROMPTFORWASTEDATE)
			{
				complianceDateGroup.IsVisible = true;
			}
			else
			{
				complianceDateGroup.IsVisible = false;
			}
		}
		private async void sourceChanged(object s, QRCodeData qrCode)
		{
			if (!string.IsNullOrWhiteSpace(qrCode.ErrorMessage) || string.IsNullOrWhiteSpace(qrCode.OriginalInputValue))
			{
				return;
			}

			var unitID = qrCode.OriginalInputValue;
			// A parsed UnitID wins over the raw input, and the result is trimmed and uppercased,
			// so " ab12 " becomes "AB12".
			if (!string.IsNullOrWhiteSpace(qrCode.UnitID))
			{
				unitID = qrCode.UnitID;
			}
			unitID = unitID.Trim().ToUpper();

			// Don't recall anything if the same container is scanned - it just takes up time
			if (unitID == LastSource)
			{
				return;
			}

			splitFrom.Text = unitID;
			// LastSource is recorded before the lookup, so the same id is not looked up again
			// until the text changes.
			LastSource = unitID;

			bool worked = await vm.setStorageUnitByString(unitID);
			if (worked == false)
			{
				vm.StorageUnitObject = null;
				splitFrom.Text = "";
				await DisplayAlert("", Localize.GetString("Unit_does_not_exist"), Localize.GetString("Ok"));
				splitFrom.Focus();
				return;
			}

			if (vm.StorageUnitObject.HZ_DateTimeShipped != null)
			{
				var message = String.Format(Localize.GetString("Container_Shipped_On_X"), vm.StorageUnitObject.HZ_DateTimeShipped.Value.ToString("dd-MMM-yyyy  HH:mm"));
				await DisplayAlert("", message, Localize.GetString("Ok"));

				vm.StorageUnitObject = null;
				splitFrom.Text = "";
				// Short pause after the alert closes before focus returns to the source field.
				await System.Threading.Tasks.Task.Delay(200);
				splitFrom.Focus();
				return;
			}

			// Set the various visibles of the pickers and editors
			if ((vm.quantifyWaste.gbPROMPTFORWASTEDATE) && (vm.IsABulkContainer() || !vm.IsAnAccumulationZone()))
			{
				complianceDateGroup.IsVisible = true;
			}
			else
			{
				complianceDateGroup.IsVisible = false;
			}


			// An existing compliance date is shown and locked; otherwise the date defaults to the
			// current time and stays editable.
			if (vm.StorageUnitObject.HZ_DateTimeCompliance != null)
			{
				// if already set, then the date cannot be changed
				complianceDateGroup.IsEnabled = false;
				vm.ComplianceDate = vm.StorageUnitObject.HZ_DateTimeCompliance;
			}
			else
			{
				complianceDateGroup.IsEnabled = true;
				if (vm.quantifyWaste.gbPROMPTFORWASTEDATE)
				{
					vm.ComplianceDate = DateTime.Now;
				}
				else
				{
					vm.ComplianceDate = DateTime.Now;
				}
			}

			bool filterProperties = false;
            vm.SourceFilter = unitID;

            vm?.LoadSourceTrackingidsCommand?.Execute(filterProperties);


			// Message value 0 selects the exact-weight method and 1 the percentage-of-capacity
			// estimate; exact weight takes priority when it is the configured default.
			if (vm.quantifyWaste.gbDEFPROMPTEXACTQTY)
			{
                MessagingCenter.Send((Application)Globals.App, "Quantify_SetSelectedWeightMethod", 0);
			}
			else if (vm.AllowPercentageEstimateOfUnitsMaxCapacity())
			{
				MessagingCenter.Send((Application)Globals.App, "Quantify_SetSelectedWeightMethod", 1);
			}
			else
			{
				MessagingCenter.Send((Application)Globals.App, "Quantify_SetSelectedWeightMethod", 0);
			}

		}


		private void sourceTextChanged(object s, EventArgs e)
		{
			LastSource = "";
			vm.SourceFilter = "";
			vm.StorageUnitObject = null;
			// Empties the grouped tracked-object list so that no rows from the previous source
			// remain.
			vm.SourceTrackedObjectsGrouped.ReplaceRange(new MvvmHelpers.ObservableRangeCollection<Storage_Xref_Waste>());
		}

	}
}
