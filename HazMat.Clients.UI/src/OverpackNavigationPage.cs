/*
 * Runs the overpack screen as two tabs that share one OverpackViewModel, with a Done toolbar
 * button that submits the overpack. The second constructor creates the view model, gives the same
 * instance to the basic and content tabs, and starts loading storage units. overPack first
 * requires at least one added or removed unit. It then tries to stamp a GPS position, calls the
 * view model's OverPack, and shows each returned message. If any message succeeds, it clears the
 * view model's unit collections and returns to the first tab.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;

using Xamarin.Forms;
using HazMat.Clients.Portable;
using Syncfusion.SfAutoComplete.XForms;
using Xamarin.Forms.PlatformConfiguration;
using Xamarin.Forms.PlatformConfiguration.AndroidSpecific;
using HazMat.DataObjects;
using HazMat.DataObjects.HelperObjects;
using System.Threading.Tasks;
using MvvmHelpers;
using Plugin.Media;
using Plugin.Media.Abstractions;
using Syncfusion.SfComboBox.XForms;

using Xamarin;
using HazMat.Utils.Helpers;
using Plugin.Geolocator;
using Plugin.Geolocator.Abstractions;

namespace HazMat.Clients.UI.Pages.HazMat
{
    class OverpackNavigationPage : Xamarin.Forms.TabbedPage
    {
        OverpackViewModel vm;
        OverpackViewModel ViewModel
        {
            get { return vm ?? (vm = BindingContext as OverpackViewModel); }
        }
        public OverpackNavigationPage()
        {          
            // Stores the running application in the shared Globals, which the rest of the app
            // reads as Globals.App.
            global::HazMat.Utils.Helpers.Globals.App = (Xamarin.Forms.Application)App.current;
            var ToolBtn = new ToolbarItem();
            ToolBtn.Text = Localize.GetString("LABEL_Done");
            ToolBtn.Command = new Command(() =>
            {
                overPack();
            });
            // Only the third OnPlatform argument names an icon, so iOS and Android get an empty
            // icon string.
            ToolBtn.Icon = Device.OnPlatform("", "", "overpack.png");
            ToolbarItems.Add(ToolBtn);
        }
        public OverpackNavigationPage(string displayName, List<HZP_MobileMenusAppletDetails> appParams) : this()
        {
            Title = displayName;

            vm = new OverpackViewModel(Navigation,appParams);
            BindingContext = vm;
            UpdatePage();
            // Both tabs receive the same instance, so selections made on either tab are what
            // overPack later submits.
            Children.Add(new OverpackBasicPage(ref vm));
            Children.Add(new OverpackContentPage(ref vm));

            vm.LoadStorageUntisCommand.Execute(false);
        }
        protected override void OnAppearing()
        {
            base.OnAppearing();
            UpdatePage();


        }
        void UpdatePage()
        {
            bool isOnline = false;
            if ((ViewModel?.StorageUnits?.Count ?? 0) == 0 || isOnline)
            {
            }
        }

        bool overPackRunning;

        /// <summary>
        /// Toolbar handler; IsBusy and overPackRunning guard against a second tap starting a
        /// parallel overpack while awaits are pending.
        /// </summary>
        private async void overPack()
        {
            if (vm.IsBusy || overPackRunning) { return; }


            // Stops when both lists are empty; one added or one removed unit is enough to proceed.
            if (vm.AddedStorageUnits.Count <= 0 && vm.RemoveStorageUnits.Count <= 0)
            {
                vm.IsBusy = false;
                await DisplayAlert("", Localize.GetString("At_Least_One_Storage_Unit_is_Required"), Localize.GetString("Ok"));
                return;
            }

            vm.IsBusy = true;
            overPackRunning = true;
            try
            {
                // The position request times out after 1000 ms, and any failure is swallowed, so
                // the overpack still runs without a GPS value.
                Position m = await Globals.location.GetPositionAsync(TimeSpan.FromMilliseconds(1000));
                // Formats the position as "latitude,longitude", for example 51.5 and -0.12 give
                // "51.5,-0.12".
                vm.overPackUnits.GPS = "" + m.Latitude + "," + m.Longitude + "";
            }
            catch (Exception)
            {
            }

            bool successful = false;
            var Results = new List<Msg_Action>();

            Results = await vm.OverPack();

            // Busy is cleared before the result dialogs so the view model is idle while the user
            // reads them.
            vm.IsBusy = false;

            if (Results.Count > 0)
            {
                foreach (var msg in Results)
                {
                    // A message of Type 0 marks success, and one such message among several is
                    // enough.
                    if (msg.Type == 0)
                    {
                        successful = true;
                    }

                    await DisplayAlert("", msg.Message, Localize.GetString("Ok"));
                    // Waits 100 ms between consecutive alerts.
                    await Task.Delay(100);
                }
            }

            if (successful)
            {
                // Resets the unit, all unit lists and their grouped copies so the next overpack
                // starts empty.
                vm.IntoUnit = null;
                await vm.setStorageUnitByString("");
                vm.AddedStorageUnits.Clear();
                vm.RemoveStorageUnits.Clear();
                vm.StorageUnits.Clear();
                vm.StorageUnitsGrouped.Clear();
                vm.StorageUnitsGroupedCopy.Clear();
                CurrentPage = Children[0];
                vm.SyncCreated();
            }
            vm.IsBusy = false;
            overPackRunning = false;
        }

    }
}
