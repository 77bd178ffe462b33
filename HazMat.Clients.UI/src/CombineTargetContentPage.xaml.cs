/*
 * Tab page that binds to a CombineViewModel passed in by reference. The view-model constructor
 * first runs the parameterless one, which sets the icon, padding and layout height, and then
 * stores and binds the model.
 */
using HazMat.Clients.Portable;
using HazMat.DataObjects;
using HazMat.Utils.Helpers;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;
using Application = Xamarin.Forms.Application;
using Xamarin.Forms.Internals;
using HazMat.DataStore;

namespace HazMat.Clients.UI.Pages.HazMat
{
	[XamlCompilation(XamlCompilationOptions.Compile)]
	public partial class CombineTargetContentPage : ContentPage
	{
		CombineViewModel vm;

		public CombineTargetContentPage()
		{
			InitializeComponent();
			Icon = Device.OnPlatform<string>("list.png", "", "");
			Padding = new Thickness(Device.OnPlatform<int>(10, 10, 0), 20, Device.OnPlatform<int>(10, 10, 0), 5);
            // Device.OnPlatform takes the iOS, Android and Windows Phone values in that order, so
            // only iOS shows the list icon. For example, with ScreenHeight 800 the layout asks for
            // 600 on iOS and Android and 800 on Windows Phone.
            mainLayout.HeightRequest = App.ScreenHeight - Device.OnPlatform<int>(200, 200, 0);
        }

		public CombineTargetContentPage(ref CombineViewModel vm) : this()
		{
			this.vm = vm;
			BindingContext = vm;
			ValidateTheParameters();
		}

		protected override void OnAppearing()
		{
			base.OnAppearing();
		}

		public void OnResume ()
		{
			
		}

        void ValidateTheParameters()
        {
        }

    }
}
