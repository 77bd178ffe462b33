/*
 * Runs the basic step of reclassifying waste, sharing a ReclassifyWasteViewModel passed in by
 * reference with the other pages. At construction it shows the waste-date group and applies a
 * default waste code, both taken from the view model's reclassifyedUnits settings. A scanned QR
 * code is reduced to its unit ID or raw input, uppercased and compared with the last accepted
 * value; a new value becomes the view model's Filter before the units are filtered asynchronously.
 * Afterwards an alert reports a shipped container or a missing unit, the entry is cleared and
 * refocused, and the unit counter is refreshed.
 */
using HazMat.Clients.Portable;
using HazMat.DataObjects;
using HazMat.DataObjects.HelperObjects;
using HazMat.Utils;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Threading.Tasks;
using System.Windows.Input;
using Xamarin.Forms;

namespace HazMat.Clients.UI.Pages.HazMat
{
    public partial class ReclassifyWasteBasicPage : ContentPage
    {
        private ReclassifyWasteViewModel vm;
        public ReclassifyWasteBasicPage()
        {
            BtnOptions = new List<string> { Localize.GetString("Batch"), Localize.GetString("Unit"), Localize.GetString("Zone") };

            InitializeComponent();

            Icon = Device.OnPlatform("home.png", "", "");

            Padding = new Thickness(Device.OnPlatform(10, 10, 0), 20, Device.OnPlatform(10, 10, 0), 5);
            // Device.OnPlatform takes iOS, Android and third-platform values, so e.g. an 800
            // screen height gives 600 on iOS and Android and 800 on the third.
            mainLayout.HeightRequest = App.ScreenHeight - Device.OnPlatform(200, 200, 0);

            
        }

        private static bool CollapsedState;

        Storage_Xref_Waste lastChanged;
        /// <summary>
        /// Falls back to the BindingContext when the field is unset and caches it in vm, so later
        /// reads skip the cast.
        /// </summary>
        private ReclassifyWasteViewModel ViewModel => vm ?? (vm = BindingContext as ReclassifyWasteViewModel);

        /// <summary>
        /// Chains to this() first so InitializeComponent has created groupWasteDate before
        /// ValidateTheParameters uses it.
        /// </summary>
        public ReclassifyWasteBasicPage(ref ReclassifyWasteViewModel vm) : this()
        {
            this.vm = vm;
            BindingContext = vm;

            ValidateTheParameters();
        }

        private void ValidateTheParameters()
        {
            if (vm.reclassifyedUnits.gbSetWasteDate)
            {
                this.groupWasteDate.IsVisible = true;
            }

            // Only the empty string skips the lookup; any other value, null included, is passed to
            // setWasteCodeByString.
            if (vm.reclassifyedUnits.gsDefaultWasteCode != "")
            {
                this.vm.setWasteCodeByString(vm.reclassifyedUnits.gsDefaultWasteCode);
            }
        }

        public ICommand SelectedChange { get; set; }
        public ICommand GroupChange { get; set; }

        protected override void OnAppearing()
        {
            base.OnAppearing();
        }

        static int unitsChanging = 0;

        List<string> BtnOptions;
        private void UpdatePage()
        {
            var collapse = false;

            // A null view model or list counts as zero units, so the entry text becomes the filter
            // only when nothing is loaded.
            if ((ViewModel?.StorageUnits?.Count ?? 0) == 0 || collapse)
            {
                ViewModel.Filter = moveFrom.Text.Trim().ToUpper();
            }
        }

        public void OnResume()
        {
            UpdatePage();
        }

        private string Last = "";
        private async void sourceChanged(object s, QRCodeData qrCode)
        {
            // Scans carrying an error, or with blank input, are dropped without touching the entry
            // or filter.
            if (!string.IsNullOrWhiteSpace(qrCode.ErrorMessage) || string.IsNullOrWhiteSpace(qrCode.OriginalInputValue))
            {
                return;
            }
            var filter = qrCode.OriginalInputValue;
            if (!string.IsNullOrWhiteSpace(qrCode.UnitID))
            {
                filter = qrCode.UnitID;
            }

            filter = filter.Trim().ToUpper();

            // Repeated reads are ignored, e.g. " abc " then "ABC" both normalize to "ABC", so the
            // second does not refilter.
            if (filter == Last)
            {
                return;
            }
            moveFrom.Text = filter;
            Last = filter;

            var collapse = false;

            ViewModel.Filter = filter;

            await vm.ExecuteFilterStorageUnitsAsync(collapse);

            // A shipped date takes precedence; the not-found alert shows only when no shipped date
            // is set.
            if (vm.DateTimeShipped.HasValue)
            {
                var message = string.Format(Localize.GetString("Container_Shipped_On_X"), vm.DateTimeShipped.Value.ToString("dd-MMM-yyyy  HH:mm"));
                await DisplayAlert("", message, Localize.GetString("Ok"));
            }
            else
            if (vm.NoSessionsFound)
            {
                await DisplayAlert("", Localize.GetString("Unit_does_not_exist"), Localize.GetString("Ok"));
            }

            moveFrom.Text = "";
            // Waits 200 ms after clearing before refocusing the entry so the next scan lands in
            // it.
            await System.Threading.Tasks.Task.Delay(200);
            moveFrom.Focus();

            this.lblUnitCounter.Text = Localize.GetString("Units_Being_Moved") + " " + vm.StorageUnits.Count();
        }
    }
}
