/*
 * Shows the overpack basic tab, bound to an OverpackViewModel that the caller shares by reference.
 * A scanned or typed unit code in esIntoUnit is normalised, shown in the field and triggers a
 * storage-unit load on that view model. Tapping a label checks the location permission and, when
 * it is granted, opens a map page with the label text and the current unit text.
 */
using System;
using HazMat.Clients.Portable;
using Plugin.Permissions;
using Plugin.Permissions.Abstractions;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;
using EntryWithScan = HazMat.Clients.UI.EntryWithScan;

namespace HazMat.Clients.UI.Pages.HazMat
{
	public partial class OverpackBasicPage : ContentPage
	{
		OverpackViewModel vm;
		/// <summary>
		/// Uses the field set by the view-model constructor and otherwise falls back to casting
		/// BindingContext, caching the result on first use.
		/// </summary>
		OverpackViewModel ViewModel => vm ?? (vm = BindingContext as OverpackViewModel);

		/// <summary>
		/// Holds the last accepted scan value so that scanning the same code again does not start
		/// another load.
		/// </summary>
		private String Last = "";

		public OverpackBasicPage()
		{			
			InitializeComponent();

			// Sets the tab's icon
			Icon = Device.OnPlatform("home.png", "", "");

			// Adding padding
			Padding = new Thickness(Device.OnPlatform(10, 10, 0), 20, Device.OnPlatform(10, 10, 0), 5);

			// Subtracts 200 on iOS and Android and nothing on the third platform.
			mainLayout.HeightRequest = App.ScreenHeight - Device.OnPlatform(200, 200, 0);
        }

		public OverpackBasicPage(ref OverpackViewModel vm) : this()
		{
			this.vm = vm;
			BindingContext = vm;
			ValidateTheParameters();
		}

		void ValidateTheParameters()
		{
		}

		protected override void OnAppearing()
		{
			base.OnAppearing();
		}

		// MARK: UI Manipulation
		void UpdatePage()
		{
			bool aBool = false;
			int? iCount = ViewModel?.StorageUnits?.Count;
			aBool = (iCount ?? 0) == 0 || aBool;
        }

        public void OnResume()
		{
			UpdatePage();
		}

        void esIntoUnit_Completed(object s, global::HazMat.DataObjects.HelperObjects.QRCodeData qrCode)
        {
            // A scan that carries an error message or has blank input is ignored.
            if (!String.IsNullOrWhiteSpace(qrCode.ErrorMessage) || String.IsNullOrWhiteSpace(qrCode.OriginalInputValue))
            {
                return;
            }
            string aString = qrCode.OriginalInputValue;
            // A decoded UnitID takes priority over the raw scanned text.
            if (!String.IsNullOrWhiteSpace(qrCode.UnitID))
            {
                aString = qrCode.UnitID;
            }
            // For example, " ab12 " becomes "AB12" before it is compared and stored.
            aString = aString.Trim().ToUpper();
            if (aString == Last)
            {
                return;
            }
            esIntoUnit.Text = aString;
            Last = aString;
            vm.LoadStorageUntisCommand.Execute(false);
        }

        async void TapGestureRecognizer_Tapped(object sender, EventArgs e)
        {
            Label gps = (Label)sender;

            try
            {
                var status = await CrossPermissions.Current.CheckPermissionStatusAsync(Permission.Location);
                if (status != PermissionStatus.Granted)
                {
                    // After the optional explanation alert, the permission request runs whenever
                    // the status was not already granted.
                    if (await CrossPermissions.Current.ShouldShowRequestPermissionRationaleAsync(Permission.Location))
                    { await DisplayAlert("Location Needed", "Location Required To use this Feature.", "OK"); }
                    {
                        status = (await CrossPermissions.Current.RequestPermissionsAsync(Permission.Location))[Permission.Location];
                    }
                }
                if (status == PermissionStatus.Granted)
                {
                    await Navigation.PushAsync(new global::HazMat.Clients.UI.Pages.Maps.MapView(gps.Text.ToUpper(), esIntoUnit.Text.ToUpper()));
                }
                else if (status != PermissionStatus.Unknown)
                {
                    await DisplayAlert("Location Denied", "Can not continue, try again.", "OK");
                }
            }
            catch (Exception)
            {
            }
        }
    }
}
