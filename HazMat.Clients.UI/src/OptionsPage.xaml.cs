/*
 * Sets up a menu list bound to an OptionsViewModel and handles its taps. A SYNC item awaits a
 * forced refresh and returns to the login page if the view model then asks for log-off. A SIGNOUT
 * item goes to the login page straight away. Three taps on the avatar show the device ID.
 */
using ImageCircle.Forms.Plugin.Abstractions;
using System;
using Xamarin.Forms;
using HazMat.Clients.Portable;
using HazMat.DataObjects;
using HazMat.Utils.Helpers;

namespace HazMat.Clients.UI.Pages.HazMat
{
    public partial class OptionsPage : ContentPage
    {
        private OptionsViewModel vm;

        /// <summary>
        /// Static, so every OptionsPage instance shares one count until it reaches three and is
        /// reset.
        /// </summary>
        public static int tapCount = 0;

        public OptionsPage()
        {
            InitializeComponent();

            ListViewOptions.SeparatorVisibility = Device.OnPlatform(SeparatorVisibility.None, SeparatorVisibility.Default, SeparatorVisibility.Default);

            vm = new OptionsViewModel(Navigation);

            BindingContext = vm;

            vm.LoadMenuOptionsCommand.Execute(false);

            CircleImageAvatar.Source = ImageSource.FromFile("profile_circle.png");

        }


        public void OnTapGestureRecognizerTapped(object s, EventArgs e)
        {
            tapCount++;

            // Taps one and two do nothing; the third shows the alert and starts the count again
            // from zero.
            if (tapCount >= 3)
            {

                DisplayAlert(Localize.GetString("Device_ID"), Globals.DeviceID , Localize.GetString("Ok"));

                tapCount = 0;
            }
        }

        public async void OnMenuItemClick(object s, ItemTappedEventArgs e)
        {
            // The handler is detached while a sync is awaited, so further taps cannot start a
            // second one, and is reattached at the end.
            ListViewOptions.ItemTapped -= OnMenuItemClick;

            HazMatMenuOption appInfo = (HazMatMenuOption)e.Item;

            if (appInfo.HZ_AppletName == "SYNC")
            {
                await vm.ExecuteForceRefreshCommandAsync();    
            
                if (vm.forceLogOff)
                {

                    // Turning off auto sign-in and clearing the user means the login page asks for
                    // credentials again.
                    Settings.AutoSignIn = false;
                    Globals.user = null;
                    Xamarin.Forms.Application.Current.MainPage = new NavigationPage(new HazMatLoginPage());

                }

            }
            else if (appInfo.HZ_AppletName == "SIGNOUT")
            {
                Settings.AutoSignIn = false;
                Globals.user = null;
                Xamarin.Forms.Application.Current.MainPage = new NavigationPage(new HazMatLoginPage());
            }

           

            ListViewOptions.ItemTapped += OnMenuItemClick;
        }

        public void OnMenuItemSelected(object s, EventArgs e)
        {
            ListView aItemsListView = (ListView)s;

            if (aItemsListView.SelectedItem != null)
            {
                // Clearing the selection leaves no row highlighted after a tap.
                aItemsListView.SelectedItem = null;
            }

        }
    }
}
