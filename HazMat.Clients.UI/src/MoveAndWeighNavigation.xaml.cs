/*
 * Tabbed host for the move-and-weigh flow. It builds one view model from the menu parameters and
 * hands that same instance to the basic and content tabs. A Done toolbar item tells the view model
 * to run the move-and-weigh on the listed containers. While the page is visible on Android the
 * keyboard resizes the window, and when it is hidden it pans instead. The back button is
 * intercepted so that the user confirms before leaving with containers still pending.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Xamarin.Forms;
using HazMat.Clients.Portable;
using HazMat.DataObjects;
using HazMat.Utils.Helpers;
using static HazMat.Clients.Portable.Localize;

namespace HazMat.Clients.UI.Pages.HazMat
{
    internal class MoveAndWeighNavigationPage : TabbedPage
    {
        MoveAndWeighViewModel vm;
        MoveAndWeighViewModel ViewModel
        {
            get { return vm ?? (vm = BindingContext as MoveAndWeighViewModel); }
        }

        string msg = "";

        public MoveAndWeighNavigationPage()
        {
            // This runs first because the parameterized constructor chains here before creating
            // the basic page, whose constructor subscribes to MessagingCenter on Globals.App.
            Globals.App = App.current;
            ToolbarItem tbMobile = new ToolbarItem
            {
                Text = Localize.GetString("LABEL_Done", ""),
                Command = new Command(
                    () =>
                    {
                        // The vm field is read only when the command fires, so it acts on the view
                        // model assigned in the parameterized constructor.
                        vm.moveAndWeighContainers();
                    }
                ),
            };
            tbMobile.Icon = (FileImageSource)Device.OnPlatform<string>
                (
                    iOS: "",
                    Android: "",
                    WinPhone: "move.png"
                );
            ToolbarItems.Add(tbMobile);

        }

        public MoveAndWeighNavigationPage(string displayName, List<HZP_MobileMenusAppletDetails> appParams) : this()
        {
            Title = displayName;
            // The view model is stored in the field before the children are built, so both tabs
            // get the same instance through ref.
            BindingContext = vm = new MoveAndWeighViewModel(Navigation, appParams);
            UpdatePage();

            // The order of the Add calls sets the tab order, so the basic entry page comes first
            // and the container list second.
            Children.Add(new MoveAndWeighBasicPage(ref vm));
            Children.Add(new MoveAndWeighContentPage(ref vm));
        }
        protected override void OnAppearing()
        {
            base.OnAppearing();

            // 2-Jan-2020 this fixes the issue where the keyboard pops-up covering the input field on the Moving and Weighing page
            if(Device.RuntimePlatform == "Android")
            {
                // Resize shrinks the window when the soft keyboard opens, so the focused entry
                // stays visible.
                Xamarin.Forms.PlatformConfiguration.AndroidSpecific.Application.UseWindowSoftInputModeAdjust(Xamarin.Forms.Application.Current.On<Xamarin.Forms.PlatformConfiguration.Android>(),
                                                                                                          Xamarin.Forms.PlatformConfiguration.AndroidSpecific.WindowSoftInputModeAdjust.Resize);
            }

            UpdatePage();
        }

        protected override void OnDisappearing()
        {
            base.OnDisappearing();

            if (Device.RuntimePlatform == "Android")
            {
                // Switches the keyboard back to Pan when the page is hidden, so other pages are
                // not resized by this page's setting.
                Xamarin.Forms.PlatformConfiguration.AndroidSpecific.Application.UseWindowSoftInputModeAdjust(Xamarin.Forms.Application.Current.On<Xamarin.Forms.PlatformConfiguration.Android>(),
                                                                                                          Xamarin.Forms.PlatformConfiguration.AndroidSpecific.WindowSoftInputModeAdjust.Pan);
            }
        }

        void UpdatePage()
        {
        }

        /// <summary>
        /// Always returns true to cancel the default back navigation; the page is popped later from
        /// the main-thread callback, either straight away or after the user confirms.
        /// </summary>
        protected override bool OnBackButtonPressed()
        {
            // Hardware Back Button in Android maps to OnBackButtonPressed event
            // Software "< Back" Navigation Button that we see in iOS maps to the Accessibility Back (swipe from Right to Left), NOT to the OnBackButtonPressed event.

            base.OnBackButtonPressed();

            // if there are no records to be matched then allow the Back button logic to continue or present the message
            Device.BeginInvokeOnMainThread(async () =>
            {

                // A non-empty list means containers were specified but not yet processed.
                if(vm.list_oMoveAndWeigh.Count() > 0)
                {
                    // In the format string, {0} is a line break and {1} is the count; for example,
                    // with 3 pending containers the message reads "(3) Container(s)" followed by a
                    // blank line before the question.
                    msg = String.Format("You have specified ({1}) Container(s) for which you have not completed the operation.{0}{0}Do you want to proceed to exit?", Environment.NewLine, vm.list_oMoveAndWeigh.Count().ToString());

                    if (await DisplayAlert("", msg, Localize.GetString("Yes", ""), Localize.GetString("No", "")))
                    {
                        Navigation.PopAsync();
                    }
                }
                else
                {
                    Navigation.PopAsync();
                }
                
            });

            return true;

        }
    }
}
