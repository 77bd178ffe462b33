/*
 * Drives a Xamarin.Forms page for entering the quantity of a waste record: exact weight or
 * percentage estimate, additional or total quantity, unit of measure, tare, and optionally a
 * reading taken from a scale. The view-model constructor binds the page, applies the preset flags
 * in vm.newWaste, then fills the two button groups. OnAppearing re-runs both toggle handlers with
 * null arguments so control states match the view model. Several handlers recompute the visibility
 * of TareGroup, scalesGroup and uomGroup; a "%AGE" unit hides the tare and scale controls, and
 * scalesGroup is kept hidden on iOS.
 */
using System;
using System.Collections.Generic;
using System.Text;
using HazMat.Clients.Portable;
using HazMat.DataObjects;
using Xamarin.Forms;
using System.Threading.Tasks;
using HazMat.DataObjects.HelperObjects;

namespace HazMat.Clients.UI.Pages.HazMat
{
    public partial class CreateWasteWeightPage : ContentPage
    {
        private CreateWasteViewModel vm;
        /// <summary>
        /// Labels for btngrpExactWeightOrEstimate; index 0 is exact weight or volume and index 1 is
        /// estimate, which the handlers test by index.
        /// </summary>
        List<string> BtnOptions = new List<string>
        {
            Localize.GetString("Weight_Volume"),
            Localize.GetString("_Estimate")
        };
        List<string> PercentOptions = new List<string>
        {
            Localize.GetString("Additional_"),
            Localize.GetString("Total_")
        };
        /// <summary>
        /// Labels for btngrpTotalWeightOrAdditional; index 0 writes to WasteQtyAdditional and index
        /// 1 to WasteQtyTotal.
        /// </summary>
        List<string> WeightOptions = new List<string>
        {
            Localize.GetString("Additional"),
            Localize.GetString("Total")
        };

        public CreateWasteWeightPage()
        {
            InitializeComponent();
            Icon = Device.OnPlatform("weight.png", "", "");
            Padding =
                new
                   Thickness(Device.OnPlatform(5, 10, 0), 10, Device.OnPlatform(5, 10, 0),
                       5);
        }

        /// <summary>
        /// Chains to the parameterless constructor so InitializeComponent has created the named
        /// controls before they are used here. ValidateTheParameters is async void and is not
        /// awaited, so anything after its first await may finish after this constructor returns.
        /// </summary>
        public CreateWasteWeightPage(ref CreateWasteViewModel vm) : this()
        {
            this.vm = vm;
            BindingContext = vm;
            bgetWeight.IsEnabled = false;
            if (Device.RuntimePlatform == Device.iOS)
                scalesGroup.IsVisible = false;
            ValidateTheParameters();
            btngrpExactWeightOrEstimate.Items = BtnOptions;
            btngrpTotalWeightOrAdditional.Items = WeightOptions;
        }

        protected override void OnAppearing()
        {
            base.OnAppearing();
            lblTareWeight.Text = vm.TareWeightText;
            sIncTare.IsEnabled = vm.UnitOrUnitTypeHasTareWeight;
            // Passing null for both arguments selects the programmatic path in
            // ExactWeightOrEstimate_Change.
            ExactWeightOrEstimate_Change(null, null);
            TotalWeightOrAdditional_Change(null, null);
        }

        private async void getWeight(object s, EventArgs e)
        {
            if (vm.SelectedScale == null)
                return;

            // IsBusy is set and a 100 ms pause follows before the scale is queried.
            vm.IsBusy = true;
            await Task.Delay(100);
            try
            {
            Msg_Action rtn = await DependencyService.Get<IWeigh>().Weigh(vm.SelectedScale);
            // Type 0 marks a successful reading; the weight arrives as text in UnitIDs and is
            // parsed with the invariant culture, so "12.345" reads as 12.345 on any device locale.
            if (rtn.Type == 0)
            {
                decimal grossWeight = Decimal.Parse(rtn.UnitIDs, System.Globalization.CultureInfo.InvariantCulture);
                decimal convertedWeight = grossWeight;

                // Units are compared without regard to case or surrounding spaces. For example,
                // 12.345 on a scale in the page's unit displays as "12.35 kg": AwayFromZero rounds
                // up at the midpoint, and "N" adds group separators.
                if (vm.UOM.HZ_UOM.ToUpper().Trim() == vm.SelectedScale.HZ_UOM.ToUpper().Trim())
                {
                    lblScaleWeight.Text = Math.Round(grossWeight, 2, MidpointRounding.AwayFromZero).ToString("N").Trim() +
                                          " " + vm.SelectedScale.HZ_UOM;
                }
                else
                {
                    convertedWeight = vm.ConvertUom(vm.SelectedScale.HZ_UOM, vm.UOM.HZ_UOM, grossWeight);
                    // The label shows the raw scale value in the scale's unit, then the converted
                    // value in the page's unit (lowercased) in brackets. Only the display is
                    // rounded; the stored quantity keeps full precision.
                    lblScaleWeight.Text = Math.Round(grossWeight, 2, MidpointRounding.AwayFromZero).ToString("N").Trim() +
                                          " " + vm.SelectedScale.HZ_UOM + " (" + Math.Round(convertedWeight, 2, MidpointRounding.AwayFromZero).ToString("N").Trim() +
                                          " " + vm.UOM.HZ_UOM.ToLower() + ")";
                }

                if (btngrpTotalWeightOrAdditional.SelectedIndex == 0)
                    vm.WasteQtyAdditional = convertedWeight;
                else
                    vm.WasteQtyTotal = convertedWeight;
            }
            else
            {
                await DisplayAlert("", rtn.Message, "Ok");
            }
            }
            catch (Exception ex)
            {
                await DisplayAlert("", ex.Message, "Ok");
            }
            // IsBusy is reset after success, failure, or when Parse or Weigh throws.
            vm.IsBusy = false;
        }

        /// <summary>
        /// A null item or a cleared selection restores manual entry. It resets the picker, shows
        /// the estimate toggle only if the view model allows it, and disables the weigh button.
        /// </summary>
        private async void ScalesChange(object s, QRCodeData qrCode)
        {
            if (qrCode == null || qrCode.SelectedItem == null)
            {

                pScales.SelectedItem = null;
                btngrpExactWeightOrEstimate.IsVisible = vm.AllowPercentageEstimateOfUnitOrUnitTypesMaxCapacity();
                bgetWeight.IsEnabled = false;
                lblScaleWeight.IsVisible = false;
                return;
            }

            pScales.SelectedItem = (HZP_Scales)qrCode.SelectedItem;
            HZP_Scales scale = (HZP_Scales)qrCode.SelectedItem;
            // Scale readings are exact, so the estimate toggle is hidden while a scale is
            // selected.
            btngrpExactWeightOrEstimate.IsVisible = false;
            bgetWeight.IsEnabled = true;
            lblScaleWeight.IsVisible = true;

            // The scale's unit is adopted only when no unit has been chosen yet; an existing unit
            // is kept and readings are converted to it in getWeight.
            if (vm.UOM == null)
                await vm.setUOMByString(scale.HZ_UOM);

            if (scale.HZ_TareIncluded == "Y")
                vm.IncTare = true;
            else
                vm.IncTare = false;
        }

        private void TotalWeightOrAdditional_Change(object s, EventArgs e)
        {
            if (btngrpTotalWeightOrAdditional.SelectedIndex == 0)
            {
                eAddWeight.IsEnabled = true;
                eQty.IsEnabled = false;
            }
            else
            {
                eQty.IsEnabled = true;
                eAddWeight.IsEnabled = false;
            }
        }

        /// <summary>
        /// Null sender and null args mean a call from OnAppearing rather than a user tap.
        /// </summary>
        private void ExactWeightOrEstimate_Change(object s, EventArgs e)
        {
            if (s == null && e == null)
            {
                if (vm.AllowPercentageEstimateOfUnitOrUnitTypesMaxCapacity())
                    btngrpExactWeightOrEstimate.IsVisible = true;
                else
                {
                    btngrpExactWeightOrEstimate.IsVisible = false;
                    // When estimates are not allowed, the group is forced back to exact mode. The
                    // early return means tare and scale visibility are not recomputed in this
                    // call.
                    if (btngrpExactWeightOrEstimate.SelectedIndex != 0)
                    {
                        btngrpExactWeightOrEstimate.SelectedIndex = 0;
                        return;
                    }
                }
            }


            if (btngrpExactWeightOrEstimate.SelectedIndex == 0)
            {
                // In exact mode, tare shows unless the unit is "%AGE". The scale check below reads
                // vm.newWaste.UOM, not vm.UOM.
                TareGroup.IsVisible = vm.UOM == null || (vm.UOM.HZ_UOM.ToUpper().Trim() != "%AGE");
                scalesGroup.IsVisible = Device.RuntimePlatform != Device.iOS && !vm.newWaste.gbParamFLAGHideScales &&
                                        (vm.newWaste.UOM == null || vm.newWaste.UOM.HZ_UOM.ToUpper().Trim() != "%AGE");
            }
            else
            {
                TareGroup.IsVisible = false;
                scalesGroup.IsVisible = false;
            }

        }
        
        private void UOMChange(object s, EventArgs e)
        {

            // Captures vm.UOM when the event fires; the checks below use this value for the "%AGE"
            // test.
            HZT_UOM_Types last = vm.UOM;
            // uomGroup is hidden for unquantified waste. It is shown when the unit holds no
            // tracked item and unquantified waste is being created. It is hidden when the preset
            // unit is locked and matches the current one; otherwise it is shown.
            if (vm.QuantifiedStatusOfWasteInUnit == Enums.eUnitWasteQuantifiedStatus.UnQuantified)
            {
                uomGroup.IsVisible = false;
            }

            else if (vm.QuantifiedStatusOfWasteInUnit == Enums.eUnitWasteQuantifiedStatus.ContainsNoTrackedItem &&
                vm.IsCreatingUnquantifiedWaste())
                uomGroup.IsVisible = true;
            else if (vm.newWaste.gbWasteUOMMayNotChange && !string.IsNullOrWhiteSpace(vm.newWaste.gsWasteUOM) &&
                     (vm.newWaste.gsWasteUOM.ToUpper().Trim() == vm.UOM.HZ_UOM.ToUpper().Trim()))
                uomGroup.IsVisible = false;
            else
                uomGroup.IsVisible = true;


            if (last != null)
            {
                if (last.HZ_UOM.ToUpper().Trim() == "%AGE")
                {
                    btngrpExactWeightOrEstimate.IsVisible = false;
                    scalesGroup.IsVisible = false;
                    TareGroup.IsVisible = false;
                }
                else
                {
                    btngrpExactWeightOrEstimate.IsVisible = vm.AllowPercentageEstimateOfUnitOrUnitTypesMaxCapacity();

                    // Scales are offered only off iOS, when not hidden by the flag, outside
                    // estimate mode (index 1), and when the waste is quantified or the unit
                    // contains no tracked item.
                    scalesGroup.IsVisible = Device.RuntimePlatform != Device.iOS && !vm.newWaste.gbParamFLAGHideScales &&
                                            btngrpExactWeightOrEstimate.SelectedIndex != 1 &&
                                            (vm.newWaste.QuantifiedStatusOfWasteInUnit == Enums.eUnitWasteQuantifiedStatus.Quantified
                                            || vm.newWaste.QuantifiedStatusOfWasteInUnit ==
                                                               Enums.eUnitWasteQuantifiedStatus.ContainsNoTrackedItem);
                    TareGroup.IsVisible = btngrpExactWeightOrEstimate.SelectedIndex == 0;


                }
            }
            else
            {
                btngrpExactWeightOrEstimate.IsVisible = vm.AllowPercentageEstimateOfUnitOrUnitTypesMaxCapacity();

                scalesGroup.IsVisible = Device.RuntimePlatform != Device.iOS && !vm.newWaste.gbParamFLAGHideScales &&
                                        btngrpExactWeightOrEstimate.SelectedIndex != 1 &&
                                        (vm.newWaste.QuantifiedStatusOfWasteInUnit == Enums.eUnitWasteQuantifiedStatus.Quantified
                                        || vm.newWaste.QuantifiedStatusOfWasteInUnit ==
                                                               Enums.eUnitWasteQuantifiedStatus.ContainsNoTrackedItem);
                TareGroup.IsVisible = btngrpExactWeightOrEstimate.SelectedIndex == 0;
            }
            
        }

        private void WeightChange(object s, EventArgs e)
        {
            Entry equals = (Entry)s;
            // An emptied entry becomes "0" so the bound quantity never receives blank text.
            if (equals.Text == null || equals.Text == "")
                equals.Text = "0";
            // In estimate mode or for unquantified waste the value is a percentage and is capped,
            // so "150" becomes "100". Text that fails to parse leaves val at 0 and is not changed.
            if (((btngrpExactWeightOrEstimate.SelectedIndex == 1 || vm.IsCreatingUnquantifiedWaste())))
            {
                double val = 0;
                double.TryParse(equals.Text, out val);
                if (val > 100)
                {
                    equals.Text = "100";
                }
            }
        }

        private async void ValidateTheParameters()
        {
            // Scale flags are applied only off iOS. gbUseScales switches to scale-only entry, the
            // hide flag overrides it, and having neither scales nor a visible scale group reopens
            // manual quantity and unit entry.
            if (Device.RuntimePlatform != Device.iOS)
            {
                if (vm.newWaste.gbUseScales)
                {
                    eQty.IsEnabled =
                           btngrpTotalWeightOrAdditional.IsVisible =
                               btngrpExactWeightOrEstimate.IsVisible = false;
                    scalesGroup.IsVisible = true;
                }

                if (vm.newWaste.gbParamFLAGHideScales)
                    scalesGroup.IsVisible = false;

                if (!vm.newWaste.gbUseScales && vm.newWaste.gbParamFLAGHideScales)
                {
                    eQty.IsEnabled = true;
                    uomGroup.IsVisible = true;
                }
            }

            // A zero preset quantity is treated as no preset and leaves WasteQtyAdditional
            // unchanged.
            if (vm.newWaste.gdecWasteQuantity != 0)
                vm.WasteQtyAdditional = vm.newWaste.gdecWasteQuantity;

            if (vm.newWaste.gbWasteQtyMayNotChange)
            {
                eQty.IsEnabled = false;
            }

            // Awaited, so the unit lock and tare steps below run only after the preset unit has
            // been applied.
            if (vm.newWaste.gsWasteUOM != null)
                await vm.setUOMByString(vm.newWaste.gsWasteUOM);

            if (vm.newWaste.gbWasteUOMMayNotChange && !string.IsNullOrWhiteSpace(vm.newWaste.gsWasteUOM))
                uomGroup.IsVisible = false;

            // The preset can only switch tare inclusion on; a false flag leaves IncTare as it was.
            if (vm.newWaste.gbTareIncluded)
                vm.IncTare = true;
        }
    }
}
