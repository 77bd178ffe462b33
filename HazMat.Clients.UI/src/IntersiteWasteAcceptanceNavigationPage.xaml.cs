/*
 * Hosts the intersite waste acceptance screen as a tabbed page. It builds one view model from the
 * navigation object and applet parameters, then hands it to a single basic page tab. While shown
 * on Android it switches the soft keyboard mode to resize, and restores it when hidden. The back
 * button is intercepted so that unprocessed containers on the current shipment trigger a
 * confirmation before the page is popped.
 */
using System;
using System.Collections.Generic;
using System.Text;
using Xamarin.Forms;
using HazMat.DataObjects;
using HazMat.Utils.Helpers;
using HazMat.Clients.Portable;

namespace HazMat.Clients.UI.Pages.HazMat
{
    internal class IntersiteWasteAcceptanceNavigationPage : TabbedPage
    {
        //*************************************************************


        public IntersiteWasteAcceptanceNavigationPage()
        {
            // Every constructor chains here, so Globals.App is set before the basic page
            // subscribes to MessagingCenter under it.
            Globals.App = App.current; 
        }

        //*************************************************************

        private IntersiteWasteAcceptanceViewModel vm;
        /// <summary>
        /// Cached lazy fallback to BindingContext; the methods here use vm, which the parameterised
        /// constructor assigns.
        /// </summary>
        private IntersiteWasteAcceptanceViewModel ViewModel { get { return vm ?? (vm = this.BindingContext as IntersiteWasteAcceptanceViewModel); } }

        //*************************************************************

        private string msg = "";


        //*************************************************************

        public IntersiteWasteAcceptanceNavigationPage(string displayName, List<HZP_MobileMenusAppletDetails> appParams) : this()
        {
            Title = displayName;
            // The same view model instance becomes this page's binding context and is shared with
            // the child tab, so both pages see the same shipment and session state.
            BindingContext = vm = new IntersiteWasteAcceptanceViewModel(Navigation, appParams);
            UpdatePage();

            // Passed by ref, but the child only reads the reference, so vm here stays the same
            // instance.
            Children.Add(new IntersiteWasteAcceptanceBasicPage(ref vm));
        }

        //*************************************************************

        protected override void OnAppearing()
        {
            base.OnAppearing();

            // While visible on Android, the window resizes for the soft keyboard; OnDisappearing
            // sets it back to Unspecified.
            if (Device.RuntimePlatform == "Android")
            {
                Xamarin.Forms.PlatformConfiguration.AndroidSpecific.Application.UseWindowSoftInputModeAdjust(Xamarin.Forms.Application.Current.On<Xamarin.Forms.PlatformConfiguration.Android>(), Xamarin.Forms.PlatformConfiguration.AndroidSpecific.WindowSoftInputModeAdjust.Resize);
            }

            UpdatePage();
        }

        //*************************************************************

        protected override void OnDisappearing()
        {
            base.OnDisappearing();
            if (Device.RuntimePlatform == "Android")
            {
                Xamarin.Forms.PlatformConfiguration.AndroidSpecific.Application.UseWindowSoftInputModeAdjust(Xamarin.Forms.Application.Current.On<Xamarin.Forms.PlatformConfiguration.Android>(), Xamarin.Forms.PlatformConfiguration.AndroidSpecific.WindowSoftInputModeAdjust.Unspecified);
            }
        }

        //*************************************************************

        private void UpdatePage()
        {
        }

        //*************************************************************

        protected override bool OnBackButtonPressed()
        {
            // Returning true cancels the default back navigation; ano runs on the main thread
            // afterwards and pops the page itself.
            base.OnBackButtonPressed();
            Device.BeginInvokeOnMainThread(() => ano());
            return true;
        }

        //*************************************************************

        private async void ano()
        {
            // Same condition as the basic page's shipment-change warning: Yes pops, No stays, and
            // with nothing pending the page pops without asking.
            if (vm.warnIfAllContainersHaveNotBeenProcessedForCurrentShipment && vm.NumberOfContainersOnShipment > 0)
            {
                // Placeholders: {0} newline, {1} remaining count, {2} shipment description, {3}
                // shipment ID.
                msg = string.Format(
                    "There are ({1}) Container(s) on the Shipment ({2} ({3})) that have not yet been accepted/rejected.{0}{0}Do you want to proceed to exit?",
                    Environment.NewLine,
                    vm.NumberOfContainersOnShipment.ToString(),
                    vm.currentShipmentObject.HZ_ShippingDescription,
                    vm.currentShipmentObject.HZ_ShippingID);
                if (await DisplayAlert("", msg, Localize.GetString("Yes"), Localize.GetString("No")))
                {
                    Navigation.PopAsync();
                }
            }
            else
            {
                Navigation.PopAsync();
            }
        }
    }
        //*************************************************************
        //*************************************************************
}
