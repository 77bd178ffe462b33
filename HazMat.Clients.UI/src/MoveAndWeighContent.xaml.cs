/*
 * Second tab of the move-and-weigh flow: it binds to the view model instance it is handed, so any
 * change made on the other tab shows up here too, and it sizes its main layout to the device
 * screen.
 */
using Xamarin.Forms;
using HazMat.Clients.Portable;
using static HazMat.Clients.Portable.Localize;

namespace HazMat.Clients.UI.Pages.HazMat
{
    public partial class MoveAndWeighContentPage : ContentPage
    {
        MoveAndWeighViewModel vm;
        MoveAndWeighViewModel ViewModel
        {
            // Lazily takes the view model from BindingContext when the field is still unset; it
            // stays null if BindingContext is not a MoveAndWeighViewModel.
            get { return vm ?? (vm = BindingContext as MoveAndWeighViewModel); }
        }

        public MoveAndWeighContentPage()
        {
            InitializeComponent();

            Icon = (FileImageSource)Device.OnPlatform<string>
                (
                iOS: "list.png",
                Android: "",
                WinPhone: ""
                );

            Padding = new Thickness(Device.OnPlatform(iOS: 10, Android: 10, WinPhone: 0), 20, Device.OnPlatform(iOS: 10, Android: 10, WinPhone: 0), 5);

            // Leaves 200 units for the tab bar and chrome on iOS and Android, none on WinPhone;
            // for example, a screen height of 800 gives a layout height of 600.
            mainLayout.HeightRequest = App.ScreenHeight - Device.OnPlatform(iOS: 200, Android: 200, WinPhone: 0);
        }

        /// <summary>
        /// Chains to the parameterless constructor so InitializeComponent, the icon and the padding
        /// are set up before the shared view model is bound.
        /// </summary>
        public MoveAndWeighContentPage(ref MoveAndWeighViewModel vm) : this()
        {
            // vm is pass in by reference so that any changes on one page get reflected on the other page
            this.vm = vm;
            BindingContext = vm;
        }

        protected override void OnAppearing()
        {
            base.OnAppearing();
        }

        public void OnResume()
        {
        }
    }
}
