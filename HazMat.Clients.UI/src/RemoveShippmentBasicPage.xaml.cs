/*
 * Lets the user remove storage units from a shipment by narrowing the view model's storage-unit
 * list by batch, unit or zone. The selector's index picks the mode. SelectorChange shows the
 * matching input and resets the shared filter state. The scan and pick handlers trim and
 * upper-case the input, skip a value equal to Last, then set Filter and FilterBy and ask the view
 * model to filter. The page must be built through the ref constructor, since the handlers use vm
 * directly.
 */
using HazMat.Clients.Portable;
using HazMat.DataObjects;
using HazMat.DataObjects.HelperObjects;
using MvvmHelpers;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Windows.Input;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace HazMat.Clients.UI.Pages.HazMat
{
    public partial class RemoveShippmentBasicPage : ContentPage
    {
        /// <summary>
        /// Set by the ref constructor; the handlers dereference it directly, so it must be assigned
        /// before any event fires.
        /// </summary>
        private RemoveShipmentViewModel vm;
        private static bool CollapsedState = false;
        private Storage_Xref_Waste lastChanged = null;
        private static int unitsChanging = 0;
        private List<string> BtnOptions;
        /// <summary>
        /// Trimmed, upper-cased filter value last applied, used to ignore repeated scans or picks;
        /// "" means nothing is applied, so the next value always passes.
        /// </summary>
        private string Last = "";

        /// <summary>
        /// Returns the cached vm, or casts BindingContext and caches it; yields null when
        /// BindingContext is not a RemoveShipmentViewModel.
        /// </summary>
        private RemoveShipmentViewModel ViewModel
        {
            get { return vm ?? (vm = BindingContext as RemoveShipmentViewModel); }
        }
        public ICommand SelectedChange { get; set; }
        public ICommand GroupChange { get; set; }

        public RemoveShippmentBasicPage()
        {
            // The order fixes what SelectedIndex means in every handler: 0 is Batch, 1 is Unit, 2
            // is Zone.
            BtnOptions = new List<string>() { Localize.GetString("Batch"), Localize.GetString("Unit"), Localize.GetString("Zone") };

            InitializeComponent();
            // Device.OnPlatform takes iOS, Android and Windows Phone values in that order, so only
            // iOS gets an icon, and the layout is 200 shorter on iOS and Android.
            Icon = (FileImageSource)Device.OnPlatform("home.png", "", "");
            mainLayout.HeightRequest = App.ScreenHeight - Device.OnPlatform(200, 200, 0);
        }

        /// <summary>
        /// Chains to the parameterless constructor so InitializeComponent creates btnGroup before
        /// its Items are assigned.
        /// </summary>
        public RemoveShippmentBasicPage(ref RemoveShipmentViewModel vm) : this()
        {
            this.vm = vm;
            this.BindingContext = vm;
            Padding = new Thickness(Device.OnPlatform(10, 10, 0), 20, Device.OnPlatform(10, 10, 0), 5);
            btnGroup.Items = BtnOptions;
            // This is async void and not awaited, so the constructor returns before the shipping
            // ID has loaded.
            ValidateTheParameters();
        }

        /// <summary>
        /// Loads the shipment's shipping ID only when one is present; a null ID leaves the view
        /// model as it is.
        /// </summary>
        private async void ValidateTheParameters()
        {
            if (vm.shipmentObject.gsSHIPPINGID != null)
            {
                await vm.setShippingIDByString(vm.shipmentObject.gsSHIPPINGID);
            }
        }

        protected override void OnAppearing()
        {
            base.OnAppearing();
        }

        private void UpdatePage()
        {
            bool recalc = false;

            // If ViewModel or StorageUnits is null, the ?. chain yields null, the comparison is
            // false, and nothing is set; a filter is applied only when the list is empty.
            if (ViewModel?.StorageUnits?.Count == 0  || recalc)
            {
                ViewModel.Filter = moveFrom.Text.Trim().ToUpper();
                ViewModel.FilterBy = btnGroup.SelectedIndex;
            }
        }

        public void OnResume()
        {
            UpdatePage();
        }

        /// <summary>
        /// Mirrors the scanned shipping ID in the picker, or clears it for a null scan, then always
        /// repopulates the storage units for the new shipment.
        /// </summary>
        private async void shipmentIDChange(object s, QRCodeData qrCode)
        {
            if (qrCode == null || qrCode.SelectedItem == null)
            {
                pShipmentID.SelectedItem = null;
            }
            else
            {
                pShipmentID.SelectedItem = (HZP_ShippingIDs)qrCode.SelectedItem;
            }
            await vm.ExecutePopulateStorageUnitsAsync(false);
        }

        private async void sourceChanged(object s, QRCodeData qrCode)
        {
            // Acts only in Unit mode; batch and zone input goes through selectedMoveFromChange.
            if (btnGroup.SelectedIndex == 1)
            {
                if (!string.IsNullOrWhiteSpace(qrCode.ErrorMessage) || string.IsNullOrWhiteSpace(qrCode.OriginalInputValue))
                {
                    return;
                }

                string nLast = qrCode.OriginalInputValue;

                // A decoded UnitID is preferred over the raw input; for example, a scan of " ab12
                // " with no UnitID becomes "AB12".
                if (!string.IsNullOrWhiteSpace(qrCode.UnitID))
                {
                    nLast = qrCode.UnitID;
                }

                nLast = nLast.Trim().ToUpper();

                if (nLast == Last) //ignore when a duplicate is returned from the scan, as it will cause a lot of processing going back and forth
                {
                    return;
                }
                else
                {
                    moveFrom.Text = nLast;
                    Last = nLast;
                }

                bool forceRefresh = false;
                ViewModel.Filter = nLast;
                ViewModel.FilterBy = btnGroup.SelectedIndex;
                await vm.ExecuteFilterStorageUnitsAsync(forceRefresh);
                // The ownership check comes first, so at most one alert is shown per scan.
                if (!vm.UnitBelongsToThisShipment)
                {
                    var msg = $"{Localize.GetString("Container_Does_Not_Belong_To_This_Shipment")}";
                    await DisplayAlert("", msg, Localize.GetString("Ok"));
                }
                else if (vm.NoSessionsFound)
                {
                    await DisplayAlert("", Localize.GetString("Unit_does_not_exist"), Localize.GetString("Ok"));
                }

                // Clears the box for the next scan, but Last keeps its value, so scanning the same
                // unit again is still ignored.
                moveFrom.Text = "";
            }
        }

        /// <summary>
        /// In batch and zone modes, any text edit drops the current filter and empties the grouped
        /// list; in unit mode it does nothing.
        /// </summary>
        private void textChanged(object s, EventArgs e)
        {
            if (btnGroup.SelectedIndex != 1)
            {
                Last = "";
                ViewModel.Filter = "";
                ViewModel.FilterBy = btnGroup.SelectedIndex;
                vm.StorageUnitsGrouped.ReplaceRange(new ObservableRangeCollection<GroupedStorageUnitCollection<string, Storage_Xref_Waste>>());
            }
        }

        /// <summary>
        /// Handles zone (2) and batch (0) picks. A cleared selection resets Last and still runs the
        /// filter with an empty value. A pick whose trimmed, upper-cased name equals Last returns
        /// before filtering.
        /// </summary>
        private async void selectedMoveFromChange(object s, QRCodeData qrCode)
        {
            if (btnGroup.SelectedIndex == 2)
            {
                bool forceRefresh = false;
                if (qrCode == null || qrCode.SelectedItem == null)
                {
                    pMoveFrom.SelectedItem = null;
                    Last = "";
                    ViewModel.Filter = "";
                }
                else
                {
                    pMoveFrom.SelectedItem = (HZP_Zone)qrCode.SelectedItem;
                    HZP_Zone zone = (HZP_Zone)qrCode.SelectedItem;
                    // Example: Last is "Z1" and zone " z1" is picked, so it matches and no
                    // refilter happens.
                    if (zone.HZ_Zone.Trim().ToUpper() == Last)
                    {
                        return;
                    }
                    Last = zone.HZ_Zone.Trim().ToUpper();
                    ViewModel.Filter = Last;
                }
                ViewModel.FilterBy = btnGroup.SelectedIndex;
                await vm.ExecuteFilterStorageUnitsAsync(forceRefresh);
            }
            else if (btnGroup.SelectedIndex == 0)
            {
                bool forceRefresh = false;
                if (qrCode == null || qrCode.SelectedItem == null)
                {
                    pBatchFrom.SelectedItem = null;
                    Last = "";
                    ViewModel.Filter = "";
                }
                else
                {
                    pBatchFrom.SelectedItem = (HZP_Batch_Info)qrCode.SelectedItem;
                    HZP_Batch_Info zone = (HZP_Batch_Info)qrCode.SelectedItem;
                    if (zone.HZ_BatchNo.Trim().ToUpper() == Last)
                    {
                        return;
                    }
                    Last = zone.HZ_BatchNo.Trim().ToUpper();
                    ViewModel.Filter = Last;
                }
                ViewModel.FilterBy = btnGroup.SelectedIndex;
                await vm.ExecuteFilterStorageUnitsAsync(forceRefresh);
            }
        }

        /// <summary>
        /// Shows only the input for the chosen mode and relabels it, then clears both pickers,
        /// Last, the not-found flag and the filter, so no state carries over between modes.
        /// </summary>
        private void SelectorChange(object s, EventArgs e)
        {
            if (btnGroup.SelectedIndex == 2)
            {
                FromZonePicker.IsVisible = true;
                FromUnitText.IsVisible = false;
                FromBatchPicker.IsVisible = false;
                lblFromZone.Text = Localize.GetString("Source_Zone");
            }
            else if (btnGroup.SelectedIndex == 0)
            {
                FromZonePicker.IsVisible = false;
                FromUnitText.IsVisible = false;
                FromBatchPicker.IsVisible = true;
                lblFromZone.Text = Localize.GetString("Batch_ID");
            }
            else if (btnGroup.SelectedIndex == 1)
            {
                FromZonePicker.IsVisible = false;
                FromUnitText.IsVisible = true;
                FromBatchPicker.IsVisible = false;
                lblFromZone.Text = Localize.GetString("Storage_Unit_ID_Barcode");
            }
            Last = "";
            // An index of -1 clears the picker's selection.
            pMoveFrom.SelectedIndex = -1;

            pBatchFrom.SelectedIndex = -1;
            ViewModel.NoSessionsFound = false;
            ViewModel.Filter = "";
            ViewModel.FilterBy = btnGroup.SelectedIndex;
            vm.IsBusy = false;
        }
    }
}
