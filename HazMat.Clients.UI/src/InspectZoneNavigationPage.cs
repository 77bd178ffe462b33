/*
 * A tabbed container for one zone inspection. It creates a single InspectZoneViewModel and hands
 * the same instance to the general, conforming and non-conforming tabs, so they share the zone,
 * the unit lists and the busy flag. The toolbar's Complete item confirms the save of the current
 * zone's inspection and clears the shared state once a save reports success. While the page is
 * shown on Android, the soft keyboard resizes the window, and it pans again after the page is
 * hidden.
 */
using System;
using System.Collections.Generic;

using Xamarin.Forms;
using HazMat.DataObjects;
using HazMat.DataObjects.HelperObjects;
using HazMat.Clients.Portable;
using System.Threading.Tasks;

namespace HazMat.Clients.UI.Pages.HazMat
{
    class InspectZoneNavigationPage : TabbedPage
    {
        /// <summary>
        /// Created only by the two-argument constructor.
        /// </summary>
        InspectZoneViewModel vm;
        public InspectZoneNavigationPage()
        {
            // The command starts createUnit without awaiting it.
            ToolbarItem barItem = new ToolbarItem() { Text = Localize.GetString("Complete", Localize.CurrentCultureInfo), Command = new Command(() => { createUnit(); }) };
            // An icon is set only on the third OnPlatform target, and iOS and Android get an empty
            // string.
            barItem.Icon = (Device.OnPlatform("", "", "inspect.png").ToString());
            this.ToolbarItems.Add(barItem);

        }
        public InspectZoneNavigationPage(string displayName,List<HZP_MobileMenusAppletDetails> appParams) :this()
        {
            Title = displayName;
            vm = new InspectZoneViewModel(Navigation, appParams);
            // The first tab reacts to the "CHANGEPAGE" message. An earlier instance's subscription
            // is removed first.
            MessagingCenter.Unsubscribe<Application,string>(App.current, "CHANGEPAGE");
            // Switches to the first tab, which is the general page added below.
            MessagingCenter.Subscribe<Application,string>(App.current, "CHANGEPAGE", (sender,args) => {this.CurrentPage = this.Children[0]; });
            
            // Tab order matters because CHANGEPAGE selects Children[0].
            this.Children.Add(new InspectZoneGeneralPage(ref vm));
            this.Children.Add(new InspectZoneConformingUnitsPage(ref vm));
            this.Children.Add(new InspectZoneNonConformingUnitsPage(ref vm));

        }

        protected override void OnAppearing()
        {
            base.OnAppearing();
            // Resize makes the keyboard shrink the layout while this page is shown. OnDisappearing
            // switches back to Pan.
            if (Device.RuntimePlatform == "Android")
            {
                Xamarin.Forms.PlatformConfiguration.AndroidSpecific.Application.UseWindowSoftInputModeAdjust(Xamarin.Forms.Application.Current.On<Xamarin.Forms.PlatformConfiguration.Android>(), Xamarin.Forms.PlatformConfiguration.AndroidSpecific.WindowSoftInputModeAdjust.Resize);
            }
            UpdatePage();
        }

        protected override void OnDisappearing()
        {
            base.OnDisappearing();
            if (Device.RuntimePlatform == "Android")
            {
                Xamarin.Forms.PlatformConfiguration.AndroidSpecific.Application.UseWindowSoftInputModeAdjust(Xamarin.Forms.Application.Current.On<Xamarin.Forms.PlatformConfiguration.Android>(), Xamarin.Forms.PlatformConfiguration.AndroidSpecific.WindowSoftInputModeAdjust.Pan);
            }
        }
        void UpdatePage()
        {
            if ((vm?.Zones?.Count ?? 0) == 0)
            {
                vm?.LoadAllCommand?.Execute(false);
            } else
            {
                // Zones are already loaded, so only the units of the current zone are reloaded.
                vm?.LoadAllUnitsForZoneCommand.Execute(false);
            }
        }

        /// <summary>
        /// The IsBusy check ignores repeated taps while a save is running, and the method returns
        /// silently when no zone is selected.
        /// </summary>
        async void createUnit()
        {
            if (vm.IsBusy)
                return;
            if (vm.Zone == null)
                return;

            vm.IsBusy = true;
            string str = Localize.GetString("Are_you_sure_you_want_to_complete_inspection_of_X", Localize.CurrentCultureInfo);

            var result = await DisplayAlert("", string.Format(str, vm.Zone.HZ_Description), Localize.GetString("Yes", Localize.CurrentCultureInfo), Localize.GetString("No", Localize.CurrentCultureInfo));

            if (result)
            {
                List<Msg_Action> msgActions = await vm.SaveInspection();

                // Every message is shown in order. After the first message with Type 0, each
                // remaining iteration clears the zone and lists and calls SyncCreated. For the
                // types [1, 0, 1], the clearing runs after the second and the third message.
                if (msgActions.Count > 0)
                {
                    bool successful = false;
                    foreach (var msg in msgActions)
                    {
                        if (msg.Type == 0)
                            successful = true;
                        await DisplayAlert("", msg.Message, Localize.GetString("Ok", Localize.CurrentCultureInfo));
                        await Task.Delay(100);
                        if (successful)
                        {
                            vm.Zone = null;
                            vm.ClearLists();
                            vm.SyncCreated();
                        }
                    }
                }
            }

            // Also reached when the user answers No, so the busy flag is released.
            vm.IsBusy = false;
        }

    }
}
