/*
 * Drives the scanning tab of a cycle count. The user picks a zone, then enters or scans either a
 * batch or a unit ID. Each entry is trimmed, upper-cased, stored in the shared view model's
 * UnitIDOrBatchID and passed to its storage-unit filter. The Batch/Unit toggle switches which
 * input control is visible and resets the previous entry and lookup state. Choosing a zone resets
 * the counted units before that zone's count is loaded, and unit lookups are refused until a zone
 * is set.
 */
using System;
using System.Collections.Generic;
using HazMat.Clients.Portable;
using Xamarin.Forms;
using System.Threading.Tasks;
using System.Windows.Input;
using Plugin.Connectivity;
using HazMat.DataObjects;
using HazMat.DataObjects.HelperObjects;
using HazMat.Utils.Helpers;

namespace HazMat.Clients.UI.Pages.HazMat
{
	public partial class CycleCountBasicPage : ContentPage
	{
		private CycleCountViewModel vm;
        /// <summary>
        /// Falls back to the BindingContext on first use and caches it, so a page built with the
        /// parameterless constructor still reaches the view model once it is bound.
        /// </summary>
        private CycleCountViewModel ViewModel => vm ?? (vm = BindingContext as CycleCountViewModel);
        private List<string> BtnOptions;
        private static bool CollapsedState = false;
        private bool validating;
        public ICommand SelectedChange { get; set; }
        public ICommand GroupChange { get; set; }
        /// <summary>
        /// Holds the last normalized batch or unit ID handled; a repeat batch selection equal to it
        /// is ignored.
        /// </summary>
        string Last;
        
        public CycleCountBasicPage ()
		{
            // Order matters: index 0 is Batch and index 1 is Unit, and the selection handlers test
            // these numbers.
            BtnOptions = new List<string> { Localize.GetString("Batch"), Localize.GetString("Unit") };
            Last = "";
            InitializeComponent();
            // Items are assigned after InitializeComponent because the XAML control exists only
            // from then on.
            btnGroup_ByBatchOrByUnit.Items = BtnOptions;

            Icon = (FileImageSource)Device.OnPlatform(iOS: "home.png", Android: "", WinPhone: "");
            Padding = new Thickness(Device.OnPlatform(10, 10, 0), 20, Device.OnPlatform(10, 10, 0), 5);
            // Reserves 200 units of screen height on iOS and Android and none on WinPhone.
            mainLayout.HeightRequest = App.ScreenHeight - Device.OnPlatform(200, 200, 0);
        }
        /// <summary>
        /// Chains to the parameterless constructor so the controls exist before the shared view
        /// model becomes the binding context.
        /// </summary>
        public CycleCountBasicPage(ref CycleCountViewModel vm) : this()
        {
            this.vm = vm;
            BindingContext = vm;
            ValidateTheParameters();
        }
        void changed_ByBatchOrByUnit(object s, EventArgs e)
        {
            // Index 0 shows the batch picker and index 1 the typed unit entry; any other index
            // leaves visibility unchanged but still runs the reset below.
            if (btnGroup_ByBatchOrByUnit.SelectedIndex == 0)
            {
                FromUnitText.IsVisible = false;
                picker_Batch.IsVisible = true;
            }
            else if (btnGroup_ByBatchOrByUnit.SelectedIndex == 1)
            {
                FromUnitText.IsVisible = true;
                picker_Batch.IsVisible = false;
            }

            // Clearing Last lets the first entry in the new mode go through even if it equals the
            // previous one.
            Last = "";
            pBatchFrom.SelectedItem = null;
            moveFrom.Text = "";
            ViewModel.InventoryNotFound = false;
            
            ViewModel.UnitIDOrBatchID = "";

            ViewModel.CylceCountMethod_ByBatchOrByUnit = btnGroup_ByBatchOrByUnit.SelectedIndex;

            vm.IsBusy = false;
        }

        async void changed_Batch(object s, QRCodeData qrCode)
        {
            // Batch selections are ignored while Unit mode is active.
            if (btnGroup_ByBatchOrByUnit.SelectedIndex == 0)
            {
                bool isHazMatApplication = false;

                // An empty selection clears the ID but still runs the filter, so the listed units
                // reflect no batch.
                if (qrCode == null || qrCode.SelectedItem == null)
                {
                    pBatchFrom.SelectedItem = null;
                    Last = "";
                    ViewModel.UnitIDOrBatchID = "";
                }
                else
                {
                    pBatchFrom.SelectedItem = (HZP_Batch_Info)qrCode.SelectedItem;
                    HZP_Batch_Info bi = (HZP_Batch_Info)qrCode.SelectedItem;
                    if (bi.HZ_BatchNo.Trim().ToUpper() == Last) //don't duplicate for enter/unfocus redundancy
                    {
                        return;
                    }

                    // For example, a batch number " b12 " becomes "B12" both here and in the view
                    // model.
                    Last = bi.HZ_BatchNo.Trim().ToUpper();
                    ViewModel.UnitIDOrBatchID = Last;
                }
                await (vm as CycleCountViewModel).ExecuteFilterStorageUnitsAsync(isHazMatApplication);
            }
            
        }

        void ValidateTheParameters()
        {
        }
        protected override void OnAppearing()
        {
            base.OnAppearing();
            // Each appearance selects Unit mode.
            btnGroup_ByBatchOrByUnit.SelectedIndex = 1;
        }
        private void UpdatePage()
        {
            bool specifyStockCheckZone = false;
            // When ViewModel is null the comparison is null == 0, which is false, so nothing is
            // copied.
            if (ViewModel?.UnitsCountedForZone?.Count == 0 || specifyStockCheckZone)
            {
                ViewModel.UnitIDOrBatchID = moveFrom.Text.Trim().ToUpper();
            }
        }
        public void OnResume()
        {
            UpdatePage();
        }

        async void changed_UnitID(object s,QRCodeData qrCode)
        {
            // Set for the whole call so that an Unfocused event raised by the alert or by the
            // refocus below cannot start a second lookup.
            if(validating)
            {
                return;
            }
            try
            {
                validating = true;
                // Detached during the lookup and reattached in finally, so the focus changes made
                // here do not re-raise this handler.
                moveFrom.Unfocused -= changed_UnitID;
                if (!string.IsNullOrWhiteSpace(qrCode.ErrorMessage) || string.IsNullOrWhiteSpace(qrCode.OriginalInputValue))
                {
                    return;
                }
                // A zone must be chosen first; focus moves to the zone picker and the scanned unit
                // is dropped.
                if (vm.ZoneToCylceCount == null)
                {
                    bpZone.Focus();
                    await DisplayAlert("", Localize.GetString("Specify_Stock_Check_Zone"), Localize.GetString("Ok"));
                    return;
                }

                string unit = qrCode.OriginalInputValue;
                // A parsed UnitID takes precedence over the raw scanned text.
                if (!string.IsNullOrWhiteSpace(qrCode.UnitID))
                    unit = qrCode.UnitID;
                unit = unit.Trim().ToUpper();
                moveFrom.Text = unit;
                Last = unit;

                bool isHazMatApplication = false;

                ViewModel.UnitIDOrBatchID = unit;
                await (vm as CycleCountViewModel).ExecuteFilterStorageUnitsAsync(isHazMatApplication);

                if (vm.InventoryNotFound)
                {
                    await DisplayAlert("", Localize.GetString("Unit_does_not_exist"), Localize.GetString("Ok"));
                }
                // The entry is cleared and refocused after a short delay so the next unit can be
                // scanned straight away.
                moveFrom.Text = "";
                await Task.Delay(200);
                moveFrom.Focus();
            }
            finally
            {
                validating = false;
                moveFrom.Unfocused += changed_UnitID;
            }
        }

        async void changed_ZoneToCycleCount(object sender, QRCodeData qrCode)
        {
            // Counts are reset before the selection is checked, so clearing the zone also discards
            // the units counted so far.
            vm.Unit_Counter = 0;
            vm.UnitsCountedForZone.Clear();
            vm.UnitsCountedForZoneGrouped.Clear();
            if (qrCode == null || qrCode.SelectedItem == null)
            {
                bpZone.SelectedItem = null;
                return;
            }
            HZP_Zone zone = (HZP_Zone)qrCode.SelectedItem;
            this.bpZone.SelectedItem = zone;

            bool isHazMatApplication = false;

            await vm.ExecuteZoneCycleCountAsync(isHazMatApplication);
        }
    }
}
