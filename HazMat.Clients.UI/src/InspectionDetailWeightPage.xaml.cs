/*
 * Lets the user record a waste quantity on an inspection either as a measured weight/volume or as
 * an estimate, working on the InspectionDetailsViewModel instance that the caller passes in. The
 * segment control picks the mode. WeightRecordChange shows or hides the UOM, tare and scales
 * groups to match that mode, saving the unit in vm.perviousUOM when switching to estimate and
 * putting it back when switching to weight. Choosing a scale through QR data hides the segment
 * buttons and enables the weigh button. getWeight then asks the platform IWeigh service for a
 * reading and converts it into the view model's unit.
 */
using System;
using System.Collections.Generic;
using System.Text;
using HazMat.Clients.Portable;
using HazMat.DataObjects;
using HazMat.DataObjects.HelperObjects;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace HazMat.Clients.UI.Pages.HazMat
{
    public partial class InspectionDetailWeightPage : ContentPage
    {
        InspectionDetailsViewModel vm;
        /// <summary>
        /// Segment items: index 0 is weight/volume and index 1 is estimate. WeightRecordChange and
        /// WeightChange both branch on that index.
        /// </summary>
        List<string> BtnOptions = new List<string> { Localize.GetString("Weight_Volume"), Localize.GetString("_Estimate") };
        
        public InspectionDetailWeightPage()
        {
            InitializeComponent();
            // Device.OnPlatform takes its values in iOS, Android, WinPhone order, so the icon is
            // set on iOS only.
            Icon = Device.OnPlatform("weight.png", "", "");
            Padding = new Thickness(Device.OnPlatform(5, 10, 0), 10, Device.OnPlatform(5, 10, 0), 5);
        }

        /// <summary>
        /// The page keeps the reference in vm, so its bindings and handlers work on the same view
        /// model as the caller. The weigh button stays disabled until ScalesChange gets a scale.
        /// </summary>
        public InspectionDetailWeightPage(ref InspectionDetailsViewModel vm) : this()
        {
            this.vm = vm;
            BindingContext = vm;
            bgetWeight.IsEnabled = false;

            // Scales start hidden on iOS. WeightRecordChange shows them again only on iOS when
            // gbHIDESCALESBUTTON is false.
            if (Device.RuntimePlatform == Device.iOS)
            {
               scalesGroup.IsVisible = false;
            }

            btnGroup.Items = BtnOptions;
        }

        protected override void OnAppearing()
        {
            base.OnAppearing();
            //hide the uom field appropriately
            WeightRecordChange(null, null);
        }

        private async void getWeight(object s, EventArgs  e)
        {
            // With no scale chosen nothing happens and IsBusy is left untouched.
            if (vm.SelectedScale == null)
            {
                return;
            }

            vm.IsBusy = true;

            Msg_Action m = await DependencyService.Get<IWeigh>().Weigh(vm.SelectedScale);

            // Type 0 counts as a good reading. A reading of "12.5" from a KG scale shows as
            // "12.5KG" with no space. The text is parsed with the invariant culture, so a dot
            // decimal works on any device locale, and it is then converted from the scale's unit
            // to vm.UOM.
            if (m?.Type == 0)
            {
                lblScaleWeight.Text = m.UnitIDs + vm.SelectedScale.HZ_UOM;
                vm.WasteQty = (double)vm.ConvertUom(vm.SelectedScale.HZ_UOM, vm.UOM.HZ_UOM, decimal.Parse(m.UnitIDs, System.Globalization.CultureInfo.InvariantCulture));
            }
            else
            {
                await DisplayAlert("", m?.Message, Localize.GetString("Ok"));
            }

            vm.IsBusy = false;

        }

        private async void ScalesChange(object s, QRCodeData qrCode)
        {
            // Clearing the scale returns to manual entry: segment buttons visible, weigh disabled,
            // reading label hidden.
            if (qrCode == null || qrCode.SelectedItem == null)
            {
                pScales.SelectedItem = null;
                btnGroup.IsVisible = true;
                bgetWeight.IsEnabled = false;
                lblScaleWeight.IsVisible = false;
                return;
            }

            pScales.SelectedItem = (global::HazMat.DataObjects.HZP_Scales)qrCode.SelectedItem;

            HZP_Scales scale = (HZP_Scales)qrCode.SelectedItem;
            btnGroup.IsVisible = false;
            bgetWeight.IsEnabled = true;
            lblScaleWeight.IsVisible = true;

            // The scale's unit is applied only when no unit is chosen yet, so an existing choice
            // is kept.
            if (vm.UOM == null)
            {
                await vm.setUOMByString(scale.HZ_UOM);
            }

            // Only the exact value "Y" turns tare on. Null, "y" or anything else turns it off.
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
        /// Works as a toggle that changes state only on a real mode change. The visibility of
        /// UOMGroup records which mode was last applied.
        /// </summary>
        void WeightRecordChange( Object s, EventArgs e)
        {

            
            //this is the button segment for the weight qual
            if (btnGroup.SelectedIndex == 0)
            {
                //got to be thracked
                if (!UOMGroup.IsVisible)
                {
                    //show the UOM
                    UOMGroup.IsVisible = true;
                    TareGroup.IsVisible = true;
                    // Restores the unit saved at the last switch to estimate.
                    vm.UOM = vm.perviousUOM;
                    lblQtyText.Text = Localize.GetString("Weight_Volume");
                    
                    if (Device.RuntimePlatform == Device.iOS && vm.quantifyWaste.gbHIDESCALESBUTTON == false)
                    {
                        scalesGroup.IsVisible = true;
                    }
                }
            }
            else //this is the button segment for unquals
            {
                //got to be untracked
                if (UOMGroup.IsVisible)
                {
                    //hide the UOM
                    UOMGroup.IsVisible  = false;
                    TareGroup.IsVisible = false;
                    // Saves the unit before setUOMPercent or setUOMUnitUOM replaces it.
                    vm.perviousUOM = vm.UOM;
                    lblQtyText.Text = Localize.GetString("Percentage");
                    scalesGroup.IsVisible = false;

                    // When WeightTypeIndexVisible is false the unit becomes a percentage.
                    // Otherwise the unit-based UOM is used.
                    if (!vm.WeightTypeIndexVisible)
                    {
                        vm.setUOMPercent();
                    }
                    else
                    {
                        vm.setUOMUnitUOM();
                    }

                }
            }
        }

        void UOMChange(Object s, EventArgs e)
        {

            var uom = vm.UOM;

            if (uom != null)
            {
                // The check ignores case and surrounding spaces, so " %age " matches. It jumps to
                // the estimate segment only when CheckHasCapacity is true.
                if (uom.HZ_UOM.ToUpper().Trim() == "%AGE" && vm.CheckHasCapacity())
                {
                    //we need to jump to unquants and only if there is a capacity booked
                    btnGroup.SelectedIndex = 1;

                }
            }
        }

        void WeightChange(Object s, EventArgs e)
        {
            //get the entry point
            var entry = (Entry)s;

            // An emptied field is refilled with "0" so the entry never stays blank.
            if (entry.Text == null || entry.Text == "")
            {
                entry.Text = "0";
            }

            if (btnGroup.SelectedIndex == 1)
            {
                double i = 0;
                double.TryParse(entry.Text, out i);

                // In estimate mode the value is capped as a percentage, so "150" becomes "100".
                // Unparsable text gives 0 and is left as typed.
                if (i > 100)
                    entry.Text = "100";
            }
        }
    }
}
