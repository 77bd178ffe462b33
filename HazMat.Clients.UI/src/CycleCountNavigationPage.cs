/*
 * Hosts the cycle count as two tabs, the scanning page and the counted-units page, built around
 * one view model created here from the navigation and menu parameters. A Done toolbar item resets
 * the zone and counted units, sorts and syncs, then returns to the first tab. On Android the
 * keyboard resizes the window while this page is shown, and the window goes back to panning once
 * the page leaves.
 */
using System.Collections.Generic;
using HazMat.Clients.Portable;
using HazMat.DataObjects;
using HazMat.Utils.Helpers;
using MvvmHelpers;
using Plugin.Connectivity;
using Xamarin.Forms;
using Xamarin.Forms.PlatformConfiguration;
using AndroidSpecific = Xamarin.Forms.PlatformConfiguration.AndroidSpecific;

namespace HazMat.Clients.UI.Pages.HazMat
{
    class CycleCountNavigationPage : Xamarin.Forms.TabbedPage
    {
        CycleCountViewModel vm;
        private CycleCountViewModel ViewModel => vm ?? (vm = BindingContext as CycleCountViewModel);
        public CycleCountNavigationPage() : base()
        {
            Globals.App = Application.Current;
            
            var done = new ToolbarItem
            {
                Text = Localize.GetString("LABEL_Done"),
                Command = new Command(() => {cycleCount();})
            };
            // Only WinPhone gets an icon; the text was just set to LABEL_Done, so the comparison
            // picks "sync.png".
            done.Icon = (FileImageSource)Device.OnPlatform("", "", done.Text == Localize.GetString("LABEL_Done") ? "sync.png" : "yes.png");
            ToolbarItems.Add(done);
        }

        public CycleCountNavigationPage(string displayName, List<HZP_MobileMenusAppletDetails> appParams) : this()
        {
            this.Title = displayName;
            // The same instance is passed by ref to both tabs, so they read and change shared
            // state.
            BindingContext = vm = new CycleCountViewModel(Navigation, appParams);
            this.UpdatePage();

            Children.Add(new CycleCountBasicPage(ref vm));
            Children.Add(new CycleCountContentPage(ref vm));
            // Lists are loaded only after both tabs exist and are bound.
            vm.LoadLists.Execute(false);
        }

        protected override void OnAppearing()
        {
            base.OnAppearing();

            if (Device.RuntimePlatform == Device.Android)
            {
                // Resize shrinks the layout above the on-screen keyboard; OnDisappearing sets Pan
                // again.
                AndroidSpecific.Application.UseWindowSoftInputModeAdjust(Xamarin.Forms.Application.Current.On<Android>(), AndroidSpecific.WindowSoftInputModeAdjust.Resize);
            }
            this.UpdatePage();
        }

        protected override void OnDisappearing()
        {
            base.OnDisappearing();
            if (Device.RuntimePlatform == Device.Android)
            {
                AndroidSpecific.Application.UseWindowSoftInputModeAdjust(Xamarin.Forms.Application.Current.On<Android>(),
                    AndroidSpecific.WindowSoftInputModeAdjust.Pan
                );
            }
        }

        void UpdatePage()
        {
            bool specifyStockCheckZone = false;
            if (ViewModel?.UnitsCountedForZone?.Count == 0 || specifyStockCheckZone)
            {
                return;
            }

        }
        void cycleCount()
        {
            // Ignored while a lookup or a group toggle has the view model marked busy.
            if(vm.IsBusy)
            {
                return;
            }

            vm.ZoneToCylceCount = null;
            // ReplaceRange with an empty collection clears the counted units inside the existing
            // bound collection.
            vm.UnitsCountedForZone.ReplaceRange(new ObservableRangeCollection<Storage_Xref_Waste>());
            vm.SortUnits();
            vm.SyncCreated();
            // Switches back to the scanning tab for the next zone.
            CurrentPage = Children[0];
            vm.IsBusy = false;
        }
    }
}
