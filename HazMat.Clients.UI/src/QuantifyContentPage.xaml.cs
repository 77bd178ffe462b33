/*
 * Second tab of the quantify screen. It sets its icon (iOS only), padding and height, then binds
 * to the QuantifyViewModel passed by reference from the tabbed parent.
 */
using Plugin.Permissions;
using ZXing.Net.Mobile.Forms;

using Xamarin.Forms;

using HazMat.Clients.Portable;
using HazMat.Utils.Helpers;
using HazMat.DataObjects;
using HazMat.DataObjects.HelperObjects;

namespace HazMat.Clients.UI.Pages.HazMat
{
    public partial class QuantifyContentPage : ContentPage
    {
        QuantifyViewModel vm;

		public QuantifyContentPage()
		{
			InitializeComponent();
			Icon = Device.OnPlatform("list.png", "", "");
			Padding = new Thickness(Device.OnPlatform(10, 10, 0), 20, Device.OnPlatform(10, 10, 0), 5);
			// Same sizing rule as the basic tab: 200 is subtracted from the screen height on iOS
			// and Android.
			mainLayout.HeightRequest = App.ScreenHeight - Device.OnPlatform (200,200,0);
		}
		public QuantifyContentPage(ref QuantifyViewModel vm) : this()
		{
			this.vm = vm;
			BindingContext = vm;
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
		}
    }
}
