/*
 * Gathers the storage units flagged for moving into a disposal request, asks the user to confirm
 * it, and submits it through the view model. The two-argument constructor first chains to the
 * parameterless one, which adds the Done toolbar item. It then creates the view model, hands that
 * same instance to both child tabs and starts loading storage units. Done runs disposeWaste, which
 * checks the zone and the selection, tries for a GPS fix, calls DisposeUnits and shows each
 * returned message. On Android the soft input mode is Resize while the page is showing and goes
 * back to Pan when it disappears.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using HazMat.Clients.Portable;
using HazMat.DataObjects;
using HazMat.DataObjects.HelperObjects;
using HazMat.Utils;
using HazMat.Utils.Helpers;
using MvvmHelpers;
using Plugin.Geolocator;
using Xamarin.Forms;
using Xamarin.Forms.PlatformConfiguration;
using Xamarin.Forms.PlatformConfiguration.AndroidSpecific;
using Application = Xamarin.Forms.Application;

namespace HazMat.Clients.UI.Pages.HazMat
{
    class DisposeWasteNavigationPage : Xamarin.Forms.TabbedPage
    {
        DisposeWasteViewModel vm;
        /// <summary>
        /// Casts BindingContext lazily; a failed cast yields null and is not cached, so the next
        /// access tries again.
        /// </summary>
        DisposeWasteViewModel ViewModel => vm ?? (vm = BindingContext as DisposeWasteViewModel);

        public DisposeWasteNavigationPage()
        {
            // The direct cast throws if App.current is not a Xamarin.Forms Application.
            Globals.App = (Application)App.current;

            ///////////////////////////////////////////////////////
            // ADD TOOLBAR ITEM
            ///////////////////////////////////////////////////////
            var toolbarItem = new ToolbarItem
            {
                Text = Localize.GetString("LABEL_Done"),
                Command = new Command(() => { disposeWaste(); })
            };
            // Device.OnPlatform takes iOS, Android and WinPhone values in that order, so only the
            // third platform gets remove.png.
            toolbarItem.Icon = Device.OnPlatform("", "", "remove.png");
            ToolbarItems.Add(toolbarItem);
        }

        public DisposeWasteNavigationPage(string displayName, List<HZP_MobileMenusAppletDetails> appParams) : this()
        {
            Title = displayName;

            // Setting both the field and BindingContext means ViewModel returns this instance
            // without casting.
            BindingContext = vm = new DisposeWasteViewModel(Navigation, appParams);

            UpdatePage();

            ///////////////////////////////////////////////////////
            // ADD CHILD PAGES
            ///////////////////////////////////////////////////////
            Children.Add(new DisposeWasteBasicPage(ref vm));
            // Both tabs receive the same vm field by reference, so selections made in either tab
            // are what disposeWaste later reads.
            Children.Add(new DisposeWasteContentPage(ref vm));

            //Make sure storage units loaded
            vm.LoadStorageUntisCommand.Execute(false);
        }

        protected override void OnAppearing()
        {
            base.OnAppearing();
            // Resize shrinks the window when the keyboard opens; OnDisappearing restores Pan so
            // later pages do not keep this mode.
            if (Device.RuntimePlatform == "Android")
            {
                global::Xamarin.Forms.Application.Current.On<Xamarin.Forms.PlatformConfiguration.Android>()
                    .UseWindowSoftInputModeAdjust(
                        Xamarin.Forms.PlatformConfiguration.AndroidSpecific.WindowSoftInputModeAdjust.Resize);
            }


            UpdatePage();
        }

        protected override void OnDisappearing()
        {
            base.OnDisappearing();
            if (Device.RuntimePlatform == "Android")
            {
                Xamarin.Forms.Application.Current.On<Android>().UseWindowSoftInputModeAdjust(
                    WindowSoftInputModeAdjust.Pan);
            }
        }

        void UpdatePage()
        {
            var viewModel = ViewModel;
        }

        /// <summary>
        /// Returning true consumes the back press; the page is popped only inside the dispatched
        /// callback, after any confirmation.
        /// </summary>
        protected override bool OnBackButtonPressed()
        {
            base.OnBackButtonPressed();
            Device.BeginInvokeOnMainThread(async () =>
            {
                if (vm.getNumberOfContainersSpecified() > 0)
                {
                    var discardWIP = Localize.GetString("QUESTION_Discard_your_work_in_progress");
                    if (await DisplayAlert("", discardWIP, Localize.GetString("Yes"), Localize.GetString("No")))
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

        async void disposeWaste()
        {
            // A second Done tap while a request is in flight returns at once.
            if (vm.IsBusy)
            {
                return;
            }

            if (vm.DisposeToZone == null)
            {
                vm.IsBusy = false;
                await DisplayAlert("", Localize.GetString("MSG_Disposal_Zone_Required"), Localize.GetString("Ok"));
                return;
            }

            //Locate all items that are selected for dispose
            var su = new List<Storage_Xref_Waste>();
            // An empty visible group is swapped for the same-keyed group in
            // StorageUnitsGroupedCopy, and ToList()[0] throws if no such group exists. For
            // example, group A empty in view with 3 moving units in the copy, plus group B with 2
            // of 5 moving, gives su.Count 5.
            foreach (var group in vm.StorageUnitsGrouped)
            {
                var grp = group.Count == 0
                    ? vm.StorageUnitsGroupedCopy.Where(g => g.Key == group.Key).ToList()[0]
                    : group;
                su.AddRange(grp.Where(unit => unit.IsMoving));
            }

            vm.containersToDispose = su;

            if (su.Count <= 0)
            {
                vm.IsBusy = false;
                await DisplayAlert("", Localize.GetString("At_Least_One_Storage_Unit_is_Required"), Localize.GetString("Ok"));
                return;
            }

            // The format gets the unit count as its first argument and the zone description from
            // disposeUnits.ToZoneObject as its second.
            var confirm = Localize.GetString("Dispose_X_Unit_in_Zone_Y");
            if (!await DisplayAlert("", string.Format(confirm, su.Count, vm.disposeUnits.ToZoneObject.HZ_Description),
                Localize.GetString("Yes"), Localize.GetString("No")))
            {
                vm.IsBusy = false;
                return;
            }

            vm.IsBusy = true;

            //Try to get the GPS position and store it in the disposal request.
            try
            {
                // Waits up to 1000 ms for a fix; any exception, timeout included, leaves GPS
                // unset, and the disposal still goes ahead.
                var position =
                    await Globals.location.GetPositionAsync(new TimeSpan(0, 0, 0, 0, 1000), null, false);
                vm.disposeUnits.GPS = $"{position.Latitude},{position.Longitude}";
            }
            catch (Exception)
            {
            }

            var successful = false;
            var messages = new List<Msg_Action>();
            messages = await vm.DisposeUnits();

            vm.IsBusy = false;

            // The run counts as successful if any message has Type 0; each message is shown in
            // turn, with a 100 ms pause between dialogs.
            if (messages.Count > 0)
            {
                foreach (var msg in messages)
                {
                    if (msg.Type == 0)
                    {
                        successful = true;
                    }

                    await DisplayAlert("", msg.Message, Localize.GetString("Ok"));
                    await System.Threading.Tasks.Task.Delay(100);
                }
            }

            if (successful)
            {
                // After success, the unit list is emptied, re-sorted and synced.
                vm.StorageUnits.ReplaceRange(new ObservableRangeCollection<Storage_Xref_Waste>());
                vm.SortUnits();
                vm.SyncCreated();
            }

            // The counters are refreshed whether or not the disposal succeeded.
            vm.refreshNumberOfContainersSpecified();
            vm.refreshNumberOfContainersSelectedForDisposal();

            vm.IsBusy = false;
        }

        /// <summary>
        /// Uses the same discard prompt as the back button but awaits the dialog on the caller's
        /// context rather than dispatching to the main thread.
        /// </summary>
        async void confirmLeavePage()
        {
            if (vm.getNumberOfContainersSpecified() > 0)
            {
                var discardWIP = Localize.GetString("QUESTION_Discard_your_work_in_progress");
                if (await DisplayAlert("", discardWIP, Localize.GetString("Yes"), Localize.GetString("No")))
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
}
