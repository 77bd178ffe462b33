using System;
using System.Linq;
using System.Threading.Tasks;
using Xamarin.Forms;
using HazMat.DataObjects;
using HazMat.Clients.Portable;
using HazMat.DataObjects.HelperObjects;
using HazMat.Utils.Helpers;
using static HazMat.Clients.Portable.Localize;

namespace HazMat.Clients.UI.Pages.HazMat
{
    public partial class MoveAndWeighBasicPage : ContentPage
    {
        /// <summary>
        /// Set only by the constructor that takes the shared view model; the parameterless
        /// constructor leaves it null, and the handlers below use it directly.
        /// </summary>
        MoveAndWeighViewModel vm;
        MoveAndWeighViewModel ViewModel
        {
            get { return vm ?? (vm = BindingContext as MoveAndWeighViewModel); }
        }
        string msg = "";
        /// <summary>
        /// Re-entrancy guard for Changed_UnitID, which awaits alerts and can be raised again while
        /// one is still open.
        /// </summary>
        bool validating = false;
        bool forceRefresh = false;
        bool alertResult = false;
        HazMatDLL.cRetval cRV;
        /// <summary>
        /// Last accepted unit ID, so a repeated Unfocused event with the same value is ignored;
        /// reset to empty whenever inputs are cleared.
        /// </summary>
        string previousUnitID = "";

        /// <summary>
        /// Builds the controls and subscribes to the focus message; the view model is attached by
        /// the other constructor.
        /// </summary>
        public MoveAndWeighBasicPage()
        {
            InitializeComponent();

            // ======================================
            // 19-Sep-2018 Dev Note
            // when trying to set this in the xaml it gets resolved to ../Assets/ instead of ../Assets/Images/
            Icon = (FileImageSource)Device.OnPlatform<string>
                (
                iOS: "home.png",
                Android: "",
                WinPhone: ""
                );
            // ======================================

            Padding = new Thickness(Device.OnPlatform(iOS: 10, Android: 10, WinPhone: 0), 20, Device.OnPlatform(iOS: 10, Android: 10, WinPhone: 0), 5);

            // message setting the FOCUS on the UnitID from the HazMatUnitAddDEL page when the Container is not known to HazMat and the user decided to scan again
            MessagingCenter.Unsubscribe<Xamarin.Forms.Application, int>(Globals.App, "MoveAndWeigh_SetFocus_UnitID");
            MessagingCenter.Subscribe<Xamarin.Forms.Application, int>(Globals.App, "MoveAndWeigh_SetFocus_UnitID", MoveAndWeigh_SetFocus_UnitID);
        }
        void MoveAndWeigh_SetFocus_UnitID(Xamarin.Forms.Application App, int index)
        {
            uiUnitID.Focus();
        }

        /// <summary>
        /// The same view model instance is handed to both tab pages, so a container added here
        /// shows on the list tab too.
        /// </summary>
        public MoveAndWeighBasicPage(ref MoveAndWeighViewModel vm) : this()
        {
            // vm is pass in by reference so that any changes on one page get reflected on the other page
            this.vm = vm;
            BindingContext = vm;

            ValidateTheParameters();

            // Zones are populated before the device zone is created and set as target, so the
            // target is not lost by a later repopulate.
            vm.PopulateZones(false);
            if (vm.oMoveAndWeigh.PARAM_DeviceIsTargetZone)
            {
                vm.CreateZoneForDeviceIDIfNotExistsAndSetAsTargetZone();
            }

            vm.PopulateWasteProfiles();
            vm.PopulateUOMs();
            vm.PopulateScales();
            vm.PopulateUnitTypes();

            // Unit, scales and quantity controls start disabled; weight is set by the scale button
            // or the default button.
            pUOM.IsEnabled = false;
            pScales.IsEnabled = false;
            eQty.IsEnabled = false;
        }

        private async void ValidateTheParameters()
        {
        }

        protected override async void OnAppearing()
        {
            base.OnAppearing();

            // 01-Jun-2020 this 3 second delay is for the scenario where the area is PRINT ONLY
            await Task.Delay(3000);

            // Focus is only forced to the unit ID field while no unit is loaded, so a reappearing
            // page does not pull focus from a unit in progress.
            if (!vm.unitObjectIsSet)
            {
                uiUnitID.Focus();
            }
        }

        void UpdatePage()
        {
        }

        public void OnResume()
        {
            UpdatePage();
        }

        /// <summary>
        /// Runs when the unit ID field loses focus; rejects an unknown container, one with a
        /// shipped date, or one already in the list, and clears the inputs on rejection.
        /// </summary>
        private async void Changed_UnitID(object s, QRCodeData qrCode)
        {
            // when focus is changed to another field
            // this function will be triggered if the contents of the field changed regardless if the user touched/clicked the field
            
            if (validating)
            {
                return;
            }

            bool UnitIsValid = true;

            try
            {
                validating = true;

                // Detached while alerts are shown so the focus changes they cause do not raise
                // this handler again; reattached in finally, even on early return.
                uiUnitID.Unfocused -= Changed_UnitID;

                // A scan error or an empty field clears the form; focus is only put back when
                // something was typed, so leaving an empty field does not trap the user.
                if (!String.IsNullOrWhiteSpace(qrCode.ErrorMessage) || String.IsNullOrWhiteSpace(qrCode.OriginalInputValue))
                {
                    // 31-Jul-2019 Dev Note
                    // the user can come into this field after touching it and then exiting the field without entering anything and the Changed_UnitID is getting triggered
                    previousUnitID = "";
                    ClearInputs();
                    if (!String.IsNullOrWhiteSpace(qrCode.OriginalInputValue))
                        uiUnitID.Focus();

                    return;
                }

                // if the user-entered / scanned value is in the "H-EXX-XXXXXX" format then use the unitID string, else use the OriginalInputValue
                string unitID = qrCode.OriginalInputValue;
                if (!String.IsNullOrWhiteSpace(qrCode.UnitID))
                    unitID = qrCode.UnitID;
                    
                // Trim and upper-case, so "h-e01 " and "H-E01" count as the same ID for the repeat
                // check and the lookup.
                unitID = unitID.Trim().ToUpper();

                // do not process the same Unit ID again unless it has been changed through the Previous/Next buttons
                if (previousUnitID == unitID)
                {
                    return;
                }

                uiUnitID.Text = unitID;

                if (await vm.setUnitByUnitID(unitID))
                {
                    //  => Container EXIST in HazMat DB (HZUD_Storage_Units table)

                    // => check to see if SHIPPED TODAY 
                    if (vm.unitObject.HZ_DateTimeShipped.HasValue)
                    {
                        UnitIsValid = false;
                        string shippedMsg = String.Format(Localize.GetString("Container_Shipped_On_X", ""), vm.unitObject.HZ_DateTimeShipped.Value.ToString("dd-MMM-yyyy  HH:mm"));

                        await DisplayAlert("", shippedMsg, Localize.GetString("Ok", ""));
                    }

                    // Only checked when the unit was not shipped, so at most one alert appears per
                    // scan.
                    if (UnitIsValid && vm.unitHasBeenSpecifiedAlready(unitID))
                    {
                        // let the user know that he has already specified this container and ask if he would like to remove it
                        UnitIsValid = false;
                        msg = Localize.GetString("QUESTION_Container_already_specified_Remove_from_list", "");
                        
                        if (await DisplayAlert("", msg, Localize.GetString("Yes", ""), Localize.GetString("No", "")))    {
                            // Answering Yes only removes the container from the list; the form is
                            // still cleared below because the unit is treated as invalid.
                            vm.removeContainerFromListOfContainers(unitID);
                        }
                    }
                }
                else
                {
                    // => Container DOES NOT EXIST in HazMat DB (HZUD_Storage_Units table)
                    UnitIsValid = false;
                    msg = Localize.GetString("Container_not_known_to_HazMat", "");
                    await DisplayAlert("", msg, Localize.GetString("Ok", ""));
                }

                // Only an accepted ID is remembered; on rejection it is reset so rescanning the
                // same ID is validated again.
                if (UnitIsValid)
                {
                    previousUnitID = unitID;
                }
                else
                {
                    ClearInputs();
                    uiUnitID.Focus();
                    previousUnitID = "";
                }
                
            }
            finally
            {
                validating = false;
                uiUnitID.Unfocused += Changed_UnitID;
            }
        }

        void textChanged_NewWeightVolume(object sender, EventArgs e)
        {
            Xamarin.Forms.Entry ent = (Xamarin.Forms.Entry)sender;

            decimal wt;
            // Any text that is not a decimal, including empty text, is replaced by "0".
            if (!decimal.TryParse(ent.Text, out wt))
            {
                ent.Text = "0";
            }

        }

        void indexChanged_TargetZone(object s, QRCodeData qrCode)
        {
            if (qrCode == null || qrCode.SelectedItem == null)
            {
                pTargetZone.SelectedItem = null;
            }
            else
            {
                pTargetZone.SelectedItem = (HZP_Zone)qrCode.SelectedItem;
            }
        }

        void indexChanged_Scales(object s, QRCodeData qrCode)
        {
            // when a different value is set in one of the pickers - set the ViewModel property value
            // the unit object record should not be updated at this time...it will be updated when the user clicks the "Confirm Container" button

            if (qrCode == null || qrCode.SelectedItem == null)
            {
                pScales.SelectedItem = null;
                return;
            }
            pScales.SelectedItem = (HZP_Scales)qrCode.SelectedItem;
        }

        async void ButtonClicked_GetWeight(object s, EventArgs e)
        {
            vm.cantConvertScalesWeightVolume = false;
            vm.text_CantConvertScalesWeightVolume = "";

            // Weighing needs a scale; without one the user is told and IsBusy is never set.
            if (vm.scalesObject == null)
            {
                msg = Localize.GetString("No_scales_has_been_specified", "");
                await DisplayAlert("", msg, Localize.GetString("Ok", ""));
                return;
            }

            vm.IsBusy = true;

            Msg_Action msgAction = await DependencyService.Get<IWeigh>().Weigh(vm.scalesObject);

            if (msgAction.Type == (int)Msg_Action_Types.OK)
            {
                // => SCALE OUTPUT WAS RETURNED    

                decimal wt = decimal.Parse(msgAction.UnitIDs, System.Globalization.CultureInfo.InvariantCulture);
                decimal? wt_converted = wt;

                // No target unit chosen means the raw scale value is taken as is.
                if (vm.newUOMObject == null)
                {
                    vm.newWeightVolume = wt;
                }
                else
                {
                    // Units are compared ignoring case and surrounding spaces, so "kg " and "KG"
                    // skip conversion.
                    if (vm.newUOMObject.HZ_UOM.ToUpper().Trim() == vm.scalesObject.HZ_UOM.ToUpper().Trim())
                    {
                        vm.newWeightVolume = wt;
                    }
                    else
                    {
                        cRV = vm.ConvertUom(wt, vm.scalesObject.HZ_UOM, vm.newUOMObject.HZ_UOM, ref wt_converted);
                        if (cRV.IsValid())
                        {
                            vm.newWeightVolume = (decimal)wt_converted;
                        }
                        else
                        {
                            // A failed conversion sets the weight to zero and shows the
                            // converter's message instead of keeping an unconverted value.
                            vm.newWeightVolume = 0;
                            vm.cantConvertScalesWeightVolume = true;
                            vm.text_CantConvertScalesWeightVolume = cRV.Message;
                        }
                    }
                }
            }
            else
            {
                await DisplayAlert("", msgAction.Message, "Ok");
            }

            vm.IsBusy = false;
        }

        void ButtonClicked_UseDefaultWeightVolume(object s, EventArgs e)
        {
            vm.Set_NewWeightAndUOM_ToDefault_For_UnitType_WasteProfile();
        }

        void ButtonClicked_Confirm(object s, EventArgs e)
        {
            // prevent the user from clicking Accept Unit twice
            try
            {
                // Handler is detached during the add so a second tap cannot add the same container
                // twice; finally restores it.
                btnAcceptUnit.Clicked -= ButtonClicked_Confirm;

                // Inputs are only cleared when the add succeeds, so a rejected container keeps its
                // entered data for correction.
                if (vm.addContainerToListOfContainers())
                {
                    ClearInputs();
                    uiUnitID.Focus();
                    previousUnitID = "";
                }
            }
            finally
            {
                btnAcceptUnit.Clicked += ButtonClicked_Confirm;
            }
        }

        /// <summary>
        /// Clears the unit ID text and the view model's unit, profile, weight and unit of measure;
        /// previousUnitID is reset by the callers.
        /// </summary>
        void ClearInputs()
        {
            uiUnitID.Text = "";
            vm.unitObject = null;
            vm.currentWasteProfileObject = null;
            vm.newWeightVolume = 0;
            vm.newUOMObject = null;
        }
    }
}
