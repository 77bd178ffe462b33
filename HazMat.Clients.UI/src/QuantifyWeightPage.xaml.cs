/*
 * A Xamarin.Forms page for entering a waste quantity, either as an exact weight or volume or as a
 * percentage estimate, with the option of reading the weight from a scale. The view model passed
 * in holds the settings (the quantifyWaste flags) and the current scale, unit, tare flag and
 * quantity. The page only shows, hides, enables and disables the method buttons, the scales group
 * and the tare group to match that state. Construction applies the settings in
 * ValidateTheParameters. OnAppearing then re-lays the controls by calling WeightMethodItemChange
 * with null arguments. The "%AGE" unit hides the scale and tare controls throughout.
 */
using System;
using System.Collections.Generic;
using HazMat.Clients.Portable;
using HazMat.DataObjects;
using HazMat.DataObjects.HelperObjects;
using HazMat.Utils.Helpers;
using MvvmHelpers;
using Xamarin.Forms;

namespace HazMat.Clients.UI.Pages.HazMat
{
    public partial class QuantifyWeightPage : ContentPage
    {
        QuantifyViewModel vm;

        /// <summary>
        /// Index 0 of the method button group is weight/volume and index 1 is estimate; every
        /// SelectedIndex check on this page relies on this order.
        /// </summary>
        List<string> BtnOptions = new List<string>() { Localize.GetString("Weight_Volume"), Localize.GetString("_Estimate") };

        public QuantifyWeightPage()
        {
            InitializeComponent();
            Icon = (FileImageSource)Device.OnPlatform("weight.png", "", "");
            this.Padding = new Thickness((int)Device.OnPlatform(5, 10, 0), 10, (int)Device.OnPlatform(5, 10, 0), 5);
            // The constructor that takes a view model subscribes here, so the weight method can be
            // switched from elsewhere through the app-wide message
            // "Quantify_SetSelectedWeightMethod". Any earlier page's subscription is removed first.
            MessagingCenter.Unsubscribe<Xamarin.Forms.Application, int>(Globals.App, "Quantify_SetSelectedWeightMethod");
            MessagingCenter.Subscribe<Xamarin.Forms.Application, int>(Globals.App, "Quantify_SetSelectedWeightMethod", SetSelectedWeightMethod);

        }

        /// <summary>
        /// Chains to the parameterless constructor first, so the controls and the message
        /// subscription exist before the view model is used. The read-weight button starts disabled
        /// and is enabled only when a scale is chosen or preset. ValidateTheParameters is async
        /// void and runs unawaited, so its steps after the first await finish after this
        /// constructor returns.
        /// </summary>
        public QuantifyWeightPage(ref QuantifyViewModel vm) : this()
        {
            this.vm = vm;
            BindingContext = vm;
            bgetWeight.IsEnabled = false;
            if (Device.RuntimePlatform == Device.iOS)
            {
                scalesGroup.IsVisible = false;

            }
            ValidateTheParameters();
            btngrpWeightMethod.Items = BtnOptions;

        }

        protected override void OnAppearing()
        {
            base.OnAppearing();
            lblTareWeight.Text = vm.TareWeightText;

            decimal? CustomerLocation_BillStorageUOMs = null;
            string TareWeight_UOM = null;
            // The include-tare switch is enabled only when the view model reports that the unit or
            // unit type carries a tare weight.
            sIncTare.IsEnabled = vm.UnitOrUnitTypeHasTareWeight(ref CustomerLocation_BillStorageUOMs, ref TareWeight_UOM);

            // Null for both arguments marks a refresh rather than a tap, which makes
            // WeightMethodItemChange also decide whether the estimate option may be offered at
            // all.
            WeightMethodItemChange(null, null);
        }

        /// <summary>
        /// Reads the selected scale through the platform IWeigh service. On OK, UnitIDs holds the
        /// reading as text. It is parsed with the invariant culture, so "12.5" is read with a dot,
        /// converted from the scale's unit to the selected unit, and stored in WasteQty. On any
        /// other result type, the returned message is shown instead.
        /// </summary>
        async void getWeight(object s, EventArgs e)
        {
            if (vm.SelectedScale == null)
            {
                return;
            }
            vm.IsBusy = true;
            var getScaleValue = await DependencyService.Get<IWeigh>().Weigh(vm.SelectedScale);

            if (getScaleValue.Type == (int)Msg_Action_Types.OK)
            {
                lblScaleWeight.Text = getScaleValue.UnitIDs + vm.SelectedScale.HZ_UOM;
                vm.WasteQty = (double)vm.ConvertUom(vm.SelectedScale.HZ_UOM, vm.UOM.HZ_UOM, decimal.Parse(getScaleValue.UnitIDs, System.Globalization.CultureInfo.InvariantCulture));

            }
            else
            {
                await DisplayAlert("", getScaleValue.Message, Localize.GetString("Ok"));
            }
            vm.IsBusy = false;
        }

        /// <summary>
        /// A null code or item clears the scale, shows the method buttons again if estimates are
        /// allowed, and disables reading. Picking a scale hides the method buttons and resets the
        /// quantity to 0. If no unit is set or the unit is "%AGE", the scale's own unit is adopted.
        /// Tare inclusion then follows the scale's HZ_TareIncluded flag, where only "Y" counts as
        /// included.
        /// </summary>
        async void ScalesChange(object s, QRCodeData qrCode)
        {
            if (qrCode == null || qrCode.SelectedItem == null)
            {
                pScales.SelectedItem = null;
                btngrpWeightMethod.IsVisible = vm.AllowPercentageEstimateOfUnitsMaxCapacity();
                this.bgetWeight.IsEnabled = false;
                lblScaleWeight.IsVisible = false;
                return;
            }

            pScales.SelectedItem = (HZP_Scales)qrCode.SelectedItem;
            HZP_Scales scale = (HZP_Scales)qrCode.SelectedItem;
            btngrpWeightMethod.IsVisible = false;
            this.bgetWeight.IsEnabled = true;
            lblScaleWeight.IsVisible = true;
            if (vm.UOM == null || vm.UOM.HZ_UOM.ToUpper().Trim() == "%AGE")
            {
                await vm.setUOMByString(scale.HZ_UOM);
            }
            eQty.Text = "0";
            vm.quantifyWaste.Qty = 0;

            // Set if Tare is Included automatically.
            if (scale.HZ_TareIncluded == "Y")
            {

                vm.IncTare = true;
            }
            else
            {
                vm.IncTare = false;
            }
        }



        /// <summary>
        /// On a refresh where estimates are not allowed, this hides the buttons, forces index 0 and
        /// returns at once if the index had to change, so the layout below is not applied in that
        /// call. Index 0 shows tare unless the unit is "%AGE". It shows scales except on iOS, when
        /// the setting hides them, or when the unit is "%AGE". Index 1 hides both and labels the
        /// quantity as a percentage.
        /// </summary>
        void WeightMethodItemChange(object s, System.EventArgs e)
        {
            if (s == null && e == null)
            {
                if (vm.AllowPercentageEstimateOfUnitsMaxCapacity())
                {
                    btngrpWeightMethod.IsVisible = true;
                }
                else
                {
                    btngrpWeightMethod.IsVisible = false;
                    if (btngrpWeightMethod.SelectedIndex != 0)
                    {
                        btngrpWeightMethod.SelectedIndex = 0;
                        return;
                    }

                }
            }

            // 0 is weight method , 1 is estimate method
            if (btngrpWeightMethod.SelectedIndex == 0)
            {
                TareGroup.IsVisible = vm.UOM == null || vm.UOM.HZ_UOM.ToUpper().Trim() != "%AGE";
                lblQtyText.Text = Localize.GetString("Weight_Volume");
                scalesGroup.IsVisible = Device.RuntimePlatform != Device.iOS && !vm.quantifyWaste.gbHIDESCALESBUTTON && (vm.quantifyWaste.UOM == null || vm.quantifyWaste.UOM.HZ_UOM.ToUpper().Trim() != "%AGE");
            }
            else
            {
                TareGroup.IsVisible = false;
                lblQtyText.Text = Localize.GetString("Percentage");
                scalesGroup.IsVisible = false;
            }
        }

        /// <summary>
        /// Runs when the unit changes. A "%AGE" unit hides the method buttons, scales and tare
        /// together. Any other unit, or none, restores them according to the estimate permission
        /// and the current method index.
        /// </summary>
        void UOMChange(object s, System.EventArgs e)
        {
            HZT_UOM_Types type = vm.UOM;
            if (type != null)
            {
                if (type.HZ_UOM.ToUpper().Trim() == "%AGE")
                {
                    btngrpWeightMethod.IsVisible = false;
                    scalesGroup.IsVisible = false;
                    TareGroup.IsVisible = false;
                }
                else
                {
                    btngrpWeightMethod.IsVisible = vm.AllowPercentageEstimateOfUnitsMaxCapacity();
                    scalesGroup.IsVisible = Device.RuntimePlatform != Device.iOS && !vm.quantifyWaste.gbHIDESCALESBUTTON && btngrpWeightMethod.SelectedIndex != 1;
                    TareGroup.IsVisible = btngrpWeightMethod.SelectedIndex == 0;
                }
            }
            else
            {
                btngrpWeightMethod.IsVisible = vm.AllowPercentageEstimateOfUnitsMaxCapacity();
                scalesGroup.IsVisible = Device.RuntimePlatform != Device.iOS && !vm.quantifyWaste.gbHIDESCALESBUTTON && btngrpWeightMethod.SelectedIndex != 1;
                TareGroup.IsVisible = btngrpWeightMethod.SelectedIndex == 0;
            }
        }

        /// <summary>
        /// Empty text becomes "0". For the "%AGE" unit or the estimate method, values above 100 are
        /// clamped, so "150" becomes "100". Text that does not parse gives 0 and is left as typed.
        /// </summary>
        void WeightChange(object s, System.EventArgs e)
        {
            var entry = (Entry)s;


            if (entry.Text == null || entry.Text == "")
            {
                entry.Text = "0";
            }
            if (vm.UOM != null && vm.UOM.HZ_UOM.ToUpper().Trim() == "%AGE")
            {
                double val = 0;
                Double.TryParse(entry.Text, out val);
                if (val > 100)
                {
                    entry.Text = "100";
                }
            }
            else if (btngrpWeightMethod.SelectedIndex == 1)
            {
                double val = 0;
                Double.TryParse(entry.Text, out val);

                if (val > 100)
                {
                    entry.Text = "100";
                }
            }
        }

        /// <summary>
        /// The scales visibility here uses the method index before the default method is chosen
        /// further down. A preset scale enables reading only if setScalesByString reports it was
        /// found. The exact-quantity setting selects index 0, and otherwise index 1 (estimate) is
        /// selected.
        /// </summary>
        private async void ValidateTheParameters()
        {
            scalesGroup.IsVisible = Device.RuntimePlatform != Device.iOS && !vm.quantifyWaste.gbHIDESCALESBUTTON && btngrpWeightMethod.SelectedIndex != 1;


            if (vm.quantifyWaste.gbSCALESMAYNOTCHANGE)
            {
                pScales.IsEnabled = false;
            }
            if (vm.quantifyWaste.gsSCALES != null)
            {
                if (await vm.setScalesByString(vm.quantifyWaste.gsSCALES))
                {
                    this.bgetWeight.IsEnabled = true;
                }
            }
            if (vm.quantifyWaste.gsDEFAULTUOM != null)
            {
                await vm.setUOMByString(vm.quantifyWaste.gsDEFAULTUOM);

            }

            if (vm.quantifyWaste.gbDEFPROMPTEXACTQTY)
            {
                btngrpWeightMethod.SelectedIndex = 0;
            }
            else
            {
                btngrpWeightMethod.SelectedIndex = 1;
            }

            if (!vm.quantifyWaste.gbALLOWPERCENTESTIMATE)
            {
                btngrpWeightMethod.IsVisible = false;
            }
        }

        /// <summary>
        /// Handler for the "Quantify_SetSelectedWeightMethod" message; the int payload becomes the
        /// method index directly.
        /// </summary>
        void SetSelectedWeightMethod(Xamarin.Forms.Application App, int index)
        {
            btngrpWeightMethod.SelectedIndex = index;
        }
    }
}
