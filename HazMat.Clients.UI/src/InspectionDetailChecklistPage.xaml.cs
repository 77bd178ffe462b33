/*
 * The checklist tab of the inspection detail screen binds to the InspectionDetailsViewModel passed
 * in by reference and sizes its main layout from the screen height. On iOS it shows an inspect
 * icon. Resume calls UpdatePage, which has an empty body.
 */
using HazMat.Clients.Portable;
using System;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace HazMat.Clients.UI.Pages.HazMat
{
	public partial class InspectionDetailChecklistPage : ContentPage
	{
        InspectionDetailsViewModel vm;
        string Last = "";
        public InspectionDetailChecklistPage()
		{
            InitializeComponent();

            // OnPlatform's order is iOS, Android, Windows Phone, so 100 comes off the height on
            // iOS and Android and nothing on Windows Phone.
            mainLayout.HeightRequest = App.ScreenHeight - Device.OnPlatform(100,100,0);
        }
        public InspectionDetailChecklistPage(ref InspectionDetailsViewModel vm): this()
        {
            this.vm = vm;
            this.BindingContext = vm;

            Icon = Device.OnPlatform ( "inspect.png","","");
        }

        public void OnMore(object sender, EventArgs e)
        {
            var mi = (MenuItem)sender;
            DisplayAlert("More Context Action", mi.CommandParameter + " more context action", "OK");
        }

        public void OnDelete(object sender, EventArgs e)
        {
            var mi = (MenuItem)sender;
            DisplayAlert("Delete Context Action", mi.CommandParameter + " delete context action", "OK");
        }

        protected override void OnAppearing()
        {
            base.OnAppearing();


        }

        void UpdatePage()
        {


        }
        public void OnResume()
        {
            UpdatePage();
        }
	}
}
