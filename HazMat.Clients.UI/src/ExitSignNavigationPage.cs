/*
 * A tabbed page that hosts the exit-sign packing tabs over one ExitSignViewModel and performs the
 * pack action from its Done toolbar item. The parameterised constructor builds the view model from
 * the menu parameters and passes it to the basic and detail tabs, adding the nuclide tab only
 * outside basic mode. PackSignAsync checks the required fields in order and stops at the first
 * missing one with an alert. In basic mode it builds the nuclide list from the default nuclide and
 * the initial activity, then calls CreateRecord and shows every returned message. When any message
 * has type 0 it syncs, clears the entered values and returns to the first tab.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Threading.Tasks;
using Xamarin.Forms;
using HazMat.Clients.UI;
using HazMat.Clients.Portable;
using HazMat.DataObjects;
using ImageCircle.Forms.Plugin.Abstractions;
using System.Net.Http;
using System.Net.Http.Headers;
using Newtonsoft.Json;
using System.Diagnostics;
using SQLite;
using HazMat.DataObjects.HelperObjects;


namespace HazMat.Clients.UI.Pages.HazMat
{
    class ExitSignNavigationPage : TabbedPage
    {
        private ExitSignViewModel vm;

        /// <summary>
        /// The parameterised constructor chains here, so the Done item exists before the view model
        /// is created. The command starts PackSignAsync without awaiting it.
        /// </summary>
        public ExitSignNavigationPage()
        {
            var packToolBar = new ToolbarItem
            {
                Text = Localize.GetString("LABEL_Done", ""),
                Command = new Command(() => { PackSignAsync(); }),
            };

            var done = packToolBar;
            // Device.OnPlatform takes iOS, Android and Windows Phone values in that order, so only
            // Windows Phone gets the pack.png icon.
            done.Icon = Device.OnPlatform("", "", "pack.png");
            this.ToolbarItems.Add(done);
        }

        public ExitSignNavigationPage(String displayName, List<HZP_MobileMenusAppletDetails> appParams) : this()
        {
            Title = displayName;
            // The view model is built before the tabs because its exitSign flags decide which tabs
            // are added and which groups the basic tab hides.
            vm = new ExitSignViewModel(this.Navigation, appParams);

            // Every tab receives the same view model instance, which is how values entered on one
            // tab reach the others and PackSignAsync.
            Children.Add(new ExitSignBasicPage(ref vm));
            Children.Add(new ExitSignDetailPage(ref vm));

            if (!vm.exitSign.gbUSEBASICMODE)
            {
                Children.Add(new ExitSignNuclidePage(ref vm));
            }
        }

        protected override void OnAppearing()
        {
            base.OnAppearing();
            // While this page is shown, Resize makes the window shrink to fit above the Android
            // soft keyboard. OnDisappearing sets the mode back to Pan for the pages that follow.
            if (Device.RuntimePlatform == Device.Android)
            {
                Xamarin.Forms.PlatformConfiguration.AndroidSpecific.Application.
                    UseWindowSoftInputModeAdjust(Xamarin.Forms.Application.Current.On<Xamarin.Forms.PlatformConfiguration.Android>(),
                    Xamarin.Forms.PlatformConfiguration.AndroidSpecific.WindowSoftInputModeAdjust.Resize
                );
            }
            UpdatePage();
        }

        protected override void OnDisappearing()
        {
            base.OnDisappearing();
            if (Device.RuntimePlatform == Device.Android)
            {
                Xamarin.Forms.PlatformConfiguration.AndroidSpecific.Application.
                    UseWindowSoftInputModeAdjust(Xamarin.Forms.Application.Current.On<Xamarin.Forms.PlatformConfiguration.Android>(),
                    Xamarin.Forms.PlatformConfiguration.AndroidSpecific.WindowSoftInputModeAdjust.Pan
                );
            }
        }


        async void PackSignAsync()
        {

            // Each check below ends the pack with a single alert, so the user sees only the first
            // missing field.
            if (vm.InToStorageUnit == null || vm.InToStorageUnit == "")
            {
                await DisplayAlert("", "The Container ID is required.", "Ok");
                return;
            }

            // Serial mode needs both the serial number and the new tracking ID to assign.
            // Tracking-ID mode needs only the existing tracking ID.
            if (vm.PackBySerial)
            {
                if (string.IsNullOrWhiteSpace(vm.SerialNo))
                {
                    await DisplayAlert("", "The Serial # of the item to pack is required.", "Ok");
                    return;
                }

                if (string.IsNullOrWhiteSpace(vm.prePrintedTrackingID))
                {
                    await DisplayAlert("", "The Tracking ID to assign to the Serial item being packed is required.", "Ok");
                    return;
                }
            }
            else
            {
                if (string.IsNullOrWhiteSpace(vm.TrackingID))
                {
                    await DisplayAlert("", "The Tracking ID of the item to pack is required.", "Ok");
                    return;
                }
            }

            if (vm.ItemType == null || vm.ItemType == "")
            {
                await DisplayAlert("", "The Item Type is required.", "Ok");
                return;
            }

            if (vm.Manufacturer == null || vm.Manufacturer == "")
            {
                await DisplayAlert("", "The Manufacturer is required.", "Ok");
                return;
            }

            if (vm.Model == null || vm.Model == "")
            {
                await DisplayAlert("", "The Model is required.", "Ok");
                return;
            }

            if (vm.Licence == null || vm.Licence == "")
            {
                await DisplayAlert("", "The Licence is required.", "Ok");
                return;
            }


            // Basic mode has no nuclide tab, so the nuclide list is rebuilt here as a single
            // entry. It uses the configured default nuclide and the entered initial activity, and
            // it requires an activity above zero.
            if (vm.exitSign.gbUSEBASICMODE)
            {
                var I = vm.InitialActivity;
                if (vm.InitialActivity == 0 || vm.InitialActivity <= 0)
                {
                    await DisplayAlert("", "Initial Activity is required", "Ok");
                    return;
                }

                // Clearing first keeps repeated packs from adding further entries to the same
                // list.
                vm.exitSign.itemNuclides.Clear();

                HZT_Nuclide_List nuclide = await vm.getNuclideByString(vm.exitSign.gsDEFAULTNUCLIDE);

                vm.exitSign.itemNuclides.Add(new ItemNuclide
                {
                    HZ_InitialActivity = vm.InitialActivity,
                    HZ_Nuclide = nuclide,
                });
            }
            else
            {
                // Outside basic mode the nuclides come from the nuclide tab, and at least one is
                // required.
                if (vm.exitSign.itemNuclides.Count <= 0)
                {
                    await DisplayAlert("", "At Least One Nuclide is required", "Ok");
                    return;
                }
            }


            bool successful = false;
            // Every returned message is shown in order, with a 100 ms pause between alerts. Any
            // message of type 0 marks the pack as successful, so for messages of types 1 and 0
            // both are shown and the form is reset.
            List<Msg_Action> retMsgs = await vm.CreateRecord();
            if (retMsgs.Count > 0)
            {
                foreach (Msg_Action m in retMsgs)
                {
                    if (m.Type == 0)
                    {
                        successful = true;
                    }
                    await DisplayAlert("", m.Message, Localize.GetString("Ok", ""));
                    await Task.Delay(100);
                }
            }

            // After a successful create the entered values are cleared and the first tab is
            // selected, ready for the next item. An empty message list leaves everything as it
            // was.
            if (successful)
            {
                vm.SyncCreated();
                vm.InToStorageUnit = null;
                vm.SerialNo = null;
                vm.TrackingID = null;
                vm.prePrintedTrackingID = null;
                vm.Model = null;
                vm.Licence = null;
                vm.ItemType = null;
                vm.Manufacturer = null;
                vm.ItemNuclides.Clear();
                vm.TrackingID_ExtensionObject = null;
                CurrentPage = Children[0];
            }
        }


        /// <summary>
        /// Called from OnAppearing; its body is empty, so it has no effect.
        /// </summary>
        void UpdatePage()
        {
        }
    }
}
