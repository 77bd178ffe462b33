/*
 * A tabbed page for taking storage units off a shipment. Its two tabs share one
 * RemoveShipmentViewModel. The toolbar's Done item runs moveWaste, which collects the units not
 * marked as moving and requires at least one unit and a shipment. It then asks for confirmation,
 * tries to attach a GPS position and calls MoveUnits. It shows every result message, and if any
 * result is OK it clears the shipment and units, sorts and syncs. On Android the soft input mode
 * is Resize while the page is shown and Pan after it leaves.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using System.Windows.Input;
using HazMat.Clients.Portable;
using HazMat.DataObjects;
using HazMat.DataObjects.HelperObjects;
using HazMat.Utils.Helpers;
using MvvmHelpers;
using Xamarin.Forms;
using Xamarin.Forms.PlatformConfiguration;
using Xamarin.Forms.PlatformConfiguration.AndroidSpecific;

namespace HazMat.Clients.UI.Pages.HazMat
{
    internal class RemoveShipmentNavigationPage : Xamarin.Forms.TabbedPage
    {
        RemoveShipmentViewModel vm;

        public RemoveShipmentNavigationPage()
        {

            // The parameterized constructor chains here, so the Done item exists before the tabs
            // are added.
            var mainSettingsToolBarItem = new ToolbarItem
            {
                Command = new Command(() => moveWaste()),
                Text = Localize.GetString("LABEL_Done"),
            };

            mainSettingsToolBarItem.Icon = (FileImageSource)Device.OnPlatform("", "", "sub.png");

            ToolbarItems.Add(mainSettingsToolBarItem);

        }

        public RemoveShipmentNavigationPage(string displayName, List<HZP_MobileMenusAppletDetails> appParams) : this()
        {
            Title = displayName;

            // The view model gets this page's Navigation and the applet parameters. The same
            // instance is passed by ref to both tabs, so they read and write shared state.
            vm = new RemoveShipmentViewModel(Navigation, appParams);
            Children.Add(new RemoveShippmentBasicPage(ref vm));


            Children.Add(new RemoveShippmentContentPage(ref vm));

            // Loading of storage units starts only once both tabs have been added.
            vm.LoadStorageUntisCommand.Execute(false);
        }

        protected override void OnAppearing()
        {
            base.OnAppearing();

            if (Device.RuntimePlatform == Device.Android)
            {
                // Resize shrinks the window when the keyboard opens so entries in the tabs stay
                // reachable; OnDisappearing sets Pan back for other pages.
                Xamarin.Forms.PlatformConfiguration.AndroidSpecific.Application.UseWindowSoftInputModeAdjust(Xamarin.Forms.Application.Current.On<Xamarin.Forms.PlatformConfiguration.Android>(), Xamarin.Forms.PlatformConfiguration.AndroidSpecific.WindowSoftInputModeAdjust.Resize);
            }
            UpdatePage();
        }

        protected override void OnDisappearing()
        {
            base.OnDisappearing();

            if (Device.RuntimePlatform == Device.Android)
            {
                Xamarin.Forms.PlatformConfiguration.AndroidSpecific.Application.UseWindowSoftInputModeAdjust(Xamarin.Forms.Application.Current.On<Xamarin.Forms.PlatformConfiguration.Android>(), Xamarin.Forms.PlatformConfiguration.AndroidSpecific.WindowSoftInputModeAdjust.Pan);
            }
        }

        private void UpdatePage()
        {
        }


        async void moveWaste()
        {

            var units = new List<Storage_Xref_Waste>();

            foreach (var group in vm.StorageUnitsGrouped)
            {
                GroupedStorageUnitCollection<string, Storage_Xref_Waste> grpToBeUsed;

                // An empty group is replaced by the group with the same key from
                // StorageUnitsGroupedCopy, which is expected to hold that key, since ToList()[0]
                // throws otherwise. In either case only units with IsMoving false are collected.
                if(group.Count == 0)
                {
                     grpToBeUsed = vm.StorageUnitsGroupedCopy.Where(g => g.Key == group.Key).ToList()[0];
                }   else
                {

                    grpToBeUsed = group;
                }


                units.AddRange(grpToBeUsed.Where(su => !su.IsMoving));
            }

            vm.ShipmentUnits = units;
            if (units.Count <= 0)
            {

                vm.IsBusy = false;
                await DisplayAlert("", Localize.GetString("At_Least_One_Storage_Unit_is_Required"), Localize.GetString("Ok"));
                return;
            }

            if (vm.ShippingIDsObject == null)
            {

                vm.IsBusy = false;
                await DisplayAlert("", Localize.GetString("Shipment_Required"), Localize.GetString("Ok"));
                return;

            }
            string title = Localize.GetString("Remove_X_Unit_From_Shipment_Y");
            // The format takes the unit count as {0} and the shipment description as {1}, for
            // example 3 and the selected shipment.
            bool promptTransfer = await DisplayAlert("", String.Format(title, units.Count, vm.ShippingIDsObject.getDescription()), Localize.GetString("Yes"), Localize.GetString("No"));
            if (!promptTransfer)
            {
                vm.IsBusy = false;
                return;
            }
            // Checked after the confirmation, so a move that is already running is not started a
            // second time.
            if (vm.IsBusy)
            {
                return;
            }

            vm.IsBusy = true;







            try
            {

                // Waits up to 1000 ms for a position. Any failure is swallowed and the GPS value
                // is left as it was.
                var locator = Globals.location;
                var position = await locator.GetPositionAsync(TimeSpan.FromMilliseconds(1000));

                vm.shipmentObject.GPS = position.Latitude + "," + position.Longitude;
            }
            catch (Exception)
            {
                // Nothing to do here. Just not going to supply the position.
            }
            var successful = false;

            // Each result is shown in turn with a 100 ms pause between them. A single OK marks the
            // whole run successful, even if other results failed.
            List<Msg_Action> results = await vm.MoveUnits();

            vm.IsBusy = false;
            if (results.Count > 0)
            {
                foreach (var result in results)
                {


                    if (result.Type == (int)Msg_Action_Types.OK)
                    {
                        successful = true;
                    }
                    await DisplayAlert("", result.Message, Localize.GetString("Ok"));
                    await Task.Delay(100);

                }

            }

            if (successful)
            {


                // On success the shipment choice and the unit list are cleared before sorting and
                // syncing, so the next removal starts empty.
                vm.ShippingIDsObject = null;
                vm.StorageUnits.ReplaceRange(new ObservableRangeCollection<Storage_Xref_Waste>());

                vm.SortUnits();



                vm.SyncCreated();


            }
            vm.IsBusy = false;

        }

    }
}
