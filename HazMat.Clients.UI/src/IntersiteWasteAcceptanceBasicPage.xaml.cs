/*
 * Drives the scan-and-decide screen for containers arriving on an intersite shipment. The unit ID
 * entry raises Changed_UnitID, which checks the container in order: it must be known, not already
 * handled this session, and belong to the selected or adopted shipment. Only then does it load the
 * container's waste, UOM and weight and add it to the view model's container list. The accept and
 * reject buttons pass that list to the view model, show any failing container ID, then sync, reset
 * and refocus for the next scan. The handlers share the view model plus the msg, alertResult and
 * validating fields, and each handler detaches itself while it awaits so it cannot re-enter.
 */
using System;
using System.Linq;
using System.Text;
using System.Threading.Tasks;
using Xamarin.Forms;
using HazMat.DataObjects;
using HazMat.DataObjects.HelperObjects;
using HazMat.Clients.Portable;
using HazMat.Utils.Helpers;

namespace HazMat.Clients.UI.Pages.HazMat
{
    public partial class IntersiteWasteAcceptanceBasicPage
    {
        /// <summary>
        /// Set directly by the view-model constructor; the handlers below read vm, not the
        /// ViewModel property.
        /// </summary>
        private IntersiteWasteAcceptanceViewModel vm;
        /// <summary>
        /// Falls back to BindingContext only while vm is null, and caches the result, so a later
        /// BindingContext change is not seen once vm is set.
        /// </summary>
        private IntersiteWasteAcceptanceViewModel ViewModel { get { return vm ?? (vm = this.BindingContext as IntersiteWasteAcceptanceViewModel); } }

        //**************************************************************
        private string msg = "";
        /// <summary>
        /// Re-entrancy guard: true while Changed_UnitID is checking a scan, so a second event
        /// arriving during its awaited alerts returns at once.
        /// </summary>
        private bool validating = false;
        private bool forceRefresh = false;
        /// <summary>
        /// Answer of the most recent Yes/No alert, shared by the shipment-change and accept
        /// handlers.
        /// </summary>
        private bool alertResult = false;

        /// <summary>
        /// Holds the UOM conversion check result in ButtonClicked_AcceptUnit; its IsValid and
        /// Message decide whether acceptance continues.
        /// </summary>
        private HazMatDLL.cRetval cRV = new HazMatDLL.cRetval();

        //**************************************************************

        public IntersiteWasteAcceptanceBasicPage()
        {
            InitializeComponent();
            // Device.OnPlatform takes iOS, Android and Windows Phone values in that order, so only
            // iOS gets an icon, and the third platform gets zero side padding.
            Icon = ((string)Device.OnPlatform("home.png", "", ""));
            Padding = new Thickness((double)Device.OnPlatform(10, 10, 0), 20, (double)Device.OnPlatform(10, 10, 0), 5);

            // The subscriber is Globals.App rather than this page, so unsubscribing first drops
            // any handler left by an earlier instance, and only the newest page receives focus
            // requests.
            MessagingCenter.Unsubscribe<Application, int>(Globals.App, "IntersiteWasteAcceptance_SetFocus_UnitID");
            // The int payload is passed to the handler but never used; any message just focuses
            // the unit ID entry.
            MessagingCenter.Subscribe<Application, int>(Globals.App, "IntersiteWasteAcceptance_SetFocus_UnitID", IntersiteWasteAcceptance_SetFocus_UnitID);
        }

        //**************************************************************

        private void IntersiteWasteAcceptance_SetFocus_UnitID(Application App, int index)
        {
            // The index argument is ignored.
            uiUnitID.Focus();
        }
        
        //**************************************************************

        public IntersiteWasteAcceptanceBasicPage(ref IntersiteWasteAcceptanceViewModel vm)
            : this()
        {
            // Assigned before the calls below because ValidateTheParameters and the population
            // calls read vm directly.
            this.vm = vm;
            BindingContext = vm;

            // Applies the display and edit parameters to the disposal route controls before any
            // lists are loaded.
            ValidateTheParameters();
            // Preselects the target zone from the logged-in user's zone string.
            vm.setTargetZoneByString(Globals.user.HZ_Zone);

            vm.PopulateShipments();
            vm.PopulateDisposalRouteHeaders();
            vm.PopulateWasteProfiles();
            vm.PopulateUOMs();

            // The X-of-Y container display starts hidden, and containers start out treated as the
            // same waste.
            vm.isVisible_XofYContainers = false;
            vm.allContainersAreTheSameWaste = true;
        }

        //**************************************************************

        private async void ValidateTheParameters()
        {
            // The route section is shown only when the display parameter is set; a visible route
            // can still be read-only when the edit parameter is off.
            stack_DisposalRoute.IsVisible = vm.oIntersiteWasteAcceptance.PARAM_display_DisposalRoute;
            pDisposalRoute.IsEnabled = vm.oIntersiteWasteAcceptance.PARAM_allowEdit_DisposalRoute;
        }

        //**************************************************************

        protected async override void OnAppearing()
        {
            base.OnAppearing();
            // Focus moves to the unit ID entry three seconds after the page appears, and the await
            // keeps the UI responsive in the meantime.
            await Task.Delay(3000);
            uiUnitID.Focus();
        }

        //**************************************************************

        private void UpdatePage()
        {
        }

        //**************************************************************

        public void OnResume()
        {
            // UpdatePage has an empty body, so resuming changes nothing on screen.
            UpdatePage();
        }
        
        //**************************************************************

        private async void Changed_UnitID(object s, QRCodeData qrCode)
        {
            if (validating)
            {
                return;
            }

            Boolean UnitIsValid = true;
            try
            {
                validating = true;
                // Detached so that focus changes caused by alerts or ClearInputs cannot re-trigger
                // this handler; the finally block reattaches it on every exit, including the early
                // returns.
                uiUnitID.Unfocused -= Changed_UnitID;

                // A decode error or a blank scan is ignored silently: there is no alert, no reset
                // and no refocus.
                if (string.IsNullOrWhiteSpace(qrCode.ErrorMessage) == false 
                    || string.IsNullOrWhiteSpace(qrCode.OriginalInputValue))
                {
                    return;
                }

                // The parsed UnitID wins over the raw input when present. For example, raw " ab12
                // " with no parsed ID becomes "AB12" and is written back into the entry.
                string unitID = qrCode.OriginalInputValue;
                if (string.IsNullOrWhiteSpace(qrCode.UnitID) == false)
                {
                    unitID = qrCode.UnitID;
                }

                //----------------------------------
                unitID = unitID.Trim().ToUpper();
                uiUnitID.Text = unitID;

                // A false result means the ID is unknown, which leads to the "not known" alert in
                // the else branch.
                if (await vm.setUnitByUnitID(unitID))
                {
                    
                    // Session lists are checked before any shipment rule, so a container already
                    // accepted or rejected this session is refused regardless of shipment.
                    if (vm.listContainersAcceptedThisSession.Contains(unitID))
                    {
                        UnitIsValid = false;
                        msg = Localize.GetString("Container_Accepted_Already_This_Session");
                        await DisplayAlert("", msg, Localize.GetString("Ok"));
                    }
                    else if (vm.listContainersRejectedThisSession.Contains(unitID))
                    {
                        UnitIsValid = false;
                        msg = Localize.GetString("Container_Rejected_Already_This_Session");
                        await DisplayAlert("", msg, Localize.GetString("Ok"));
                    }

                    if (UnitIsValid) 
                    {
                        // No shipping ID means refusal. With no shipment chosen yet, the
                        // container's own shipment is looked up and adopted. Otherwise the two IDs
                        // must match, ignoring case and surrounding spaces.
                        if (string.IsNullOrWhiteSpace(vm.unitObject.HZ_Shippingid))
                        {
                            UnitIsValid = false;
                            msg = Localize.GetString("Container_does_not_belong_to_a_Shipment");
                            await DisplayAlert("", msg, Localize.GetString("Ok"));
                        }
                        else if (vm.shipmentObject == null)
                        {
                            // On success, the container's shipment becomes vm.shipmentObject,
                            // which later scans are compared against.
                            if (!await vm.setShipmentByContainersShippingID(unitID))
                            {
                                UnitIsValid = false;
                                msg = Localize.GetString("Container_does_not_belong_to_an_Intersite_Shipment");
                                await DisplayAlert("", msg, Localize.GetString("Ok"));
                            }
                        }
                        else if (vm.unitObject.HZ_Shippingid.ToUpper().Trim() != vm.shipmentObject.HZ_ShippingID.ToUpper().Trim())
                        {
                            UnitIsValid = false;
                            msg = Localize.GetString("Container_does_not_belong_to_selected_Intersite_Shipment");
                            await DisplayAlert("", msg, Localize.GetString("Ok"));
                        }
                    }

                    if (UnitIsValid) 
                    {
                        // Runs only for a valid container, setting its last waste, UOM and current
                        // weight/volume before it joins the list.
                        await vm.setWasteAndUOMUsingContainersLastWaste();
                        await vm.calculateCurrentWeightVolumeInContainer();
                    }

                    if (UnitIsValid) 
                    {
                        // Records the shipment the container was taken against;
                        // indexChanged_Shipment compares later shipment selections with this
                        // value.
                        vm.currentShipmentObject = vm.shipmentObject;
                        await vm.addContainerToListOfContainers();
                    }
                }
                else
                {
                    UnitIsValid = false;
                    msg = Localize.GetString("Container_not_known_to_HazMat");
                    await DisplayAlert("", msg, Localize.GetString("Ok"));
                }

                //-------------------------------------
                if (!UnitIsValid)
                {
                    // Any refusal clears the view model's per-container values and the inputs,
                    // then refocuses for the next scan; a valid container keeps its values for
                    // accept or reject.
                    vm.resetValuesForNextContainer();
                    ClearInputs();
                    uiUnitID.Focus();
                }
            }
            finally
            {
                validating = false;
                uiUnitID.Unfocused += Changed_UnitID;
            }
        }

        //**************************************************************

        private void indexChanged_DisposalRoute(object s, QRCodeData qrCode)
        {
            // A null argument or a null selection clears the disposal route picker.
            if (qrCode == null || qrCode.SelectedItem == null)
            {
                pDisposalRoute.SelectedItem = null;
                return;
            }
            pDisposalRoute.SelectedItem = ((HZP_Disposal_Route_Header)qrCode.SelectedItem);
        }

        //**************************************************************

        private async void indexChanged_Shipment(object s, QRCodeData qrCode)
        {
            // The warning applies only after a container has set currentShipmentObject, and only
            // when the new selection is cleared or has a different shipping ID.
            if (vm.currentShipmentObject != null)
            {
                if (vm.shipmentObject == null || vm.shipmentObject.HZ_ShippingID != vm.currentShipmentObject.HZ_ShippingID)
                {
                    // Yes turns the warning off for the rest of the session and resets the
                    // per-container values; No restores the previous shipment and refocuses the
                    // unit ID entry.
                    if (vm.warnIfAllContainersHaveNotBeenProcessedForCurrentShipment && vm.NumberOfContainersOnShipment > 0)
                    {
                        // Placeholders: {0} newline, {1} remaining container count, {2} shipment
                        // description, {3} shipment ID.
                        msg = string.Format(
                            "There are ({1}) Container(s) on the Shipment ({2} ({3})) that have not yet been accepted/rejected.{0}{0}Do you want to proceed?",
                            Environment.NewLine,
                            vm.NumberOfContainersOnShipment.ToString(),
                            vm.currentShipmentObject.HZ_ShippingDescription,
                            vm.currentShipmentObject.HZ_ShippingID);
                        alertResult = await DisplayAlert("", msg, Localize.GetString("Yes"), Localize.GetString("No"));
                        if (alertResult)
                        {
                            vm.warnIfAllContainersHaveNotBeenProcessedForCurrentShipment = false;
                            vm.resetValuesForNextContainer();
                        }
                        else
                        {
                            vm.shipmentObject = vm.currentShipmentObject;
                            uiUnitID.Focus();
                        }
                    }
                }
            }
        }

        //**************************************************************

        void textChanged_NewWeightVolume(object sender, EventArgs e)
        {
            var item = (Entry)sender;
            decimal decimalResult;
            // Non-numeric text, including an empty entry, is replaced by "0". For example, "12a"
            // becomes "0" while "12.5" stays; the resulting second TextChanged then parses and
            // stops.
            if (!decimal.TryParse(item.Text, out decimalResult)) item.Text = "0";
        }

        //**************************************************************

        private void indexChanged_TargetZone(object s, QRCodeData qrCode)
        {
            if (qrCode == null || qrCode.SelectedItem == null)
            {
                // A null argument or a null selection clears the target zone picker.
                pTargetZone.SelectedItem = null;
                return;
            }
            pTargetZone.SelectedItem = ((HZP_Zone)qrCode.SelectedItem);
        }

        //**************************************************************

        private void indexChanged_NewWasteProfile(object s, QRCodeData qrCode)
        {
        }

        //**************************************************************

        private async void ButtonClicked_AcceptUnit(object s, EventArgs e)
        {
            try
            {
                // Detached so a second tap during the awaited alerts or processing cannot start a
                // parallel accept; the finally block reattaches it.
                btnAcceptUnit.Clicked -= ButtonClicked_AcceptUnit;

                // At least one scanned container and a target zone are required before anything is
                // processed.
                if (vm.listUnitObjects.Count() == 0)
                {
                    msg = Localize.GetString("No_container_has_been_specified");
                    await DisplayAlert("", msg, Localize.GetString("Ok"));
                    return;
                }

                if (vm.targetZoneObject == null)
                {
                    msg = Localize.GetString("A_Zone_must_be_specified.");
                    await DisplayAlert("", msg, Localize.GetString("Ok"));
                    return;
                }

                // Only vm.unitObject, the most recently scanned unit, is checked against the
                // chosen UOM; a failure shows the returned message and stops.
                cRV = HazMatDLL.cUnit.AllWasteInUnitCanBeConvertedIntoSpecifiedUOM(vm.unitObject.HZ_Unit, vm.newUOMObject.HZ_UOM);
                if (!cRV.IsValid())
                {
                    await DisplayAlert("", cRV.Message, Localize.GetString("Ok"));
                    return;
                }

                //------------
                // If the current waste profile does not equal the new waste profile, ask if you want to continue to assign the new profile to the container.
                // If you have already re-profiled the current waste code in this session, then do not ask.
                // At the end of the process, ask if you want to continue to assign the new waste profile to containers with the current waste profile in this session.
                if (vm.currentWasteProfileObject != null && vm.currentWasteProfileObject.HZ_Waste != vm.newWasteProfileObject.HZ_Waste)
                {
                    bool foundPrevious = false;
                    string profileToAssign = null;

                    // WasteProfilesToAlter maps a current waste code to a replacement code.
                    // Prompts are skipped only when the stored replacement equals the newly chosen
                    // code, so with A mapped to B, choosing B is silent but choosing C prompts
                    // again.
                    if (vm.WasteProfilesToAlter.TryGetValue(vm.currentWasteProfileObject.HZ_Waste, out profileToAssign))
                    {
                        foundPrevious = (vm.newWasteProfileObject.HZ_Waste == profileToAssign);
                    }

                    if (foundPrevious == false)
                    {
                        msg = string.Format(
                            "You are assigning a new Waste Profile to the Container.{0}{0}Current:{0}{1}{0}{0}New:{0}{2}{0}{0}{0}Do you want to proceed?",
                            Environment.NewLine,
                            vm.currentWasteProfileObject.ValueDescription,
                            vm.newWasteProfileObject.ValueDescription);
                        alertResult = await DisplayAlert("", msg, Localize.GetString("Yes"), Localize.GetString("No"));
                        // Answering No returns without accepting, and the scanned container and
                        // inputs are kept.
                        if (alertResult == false)
                        {
                            return;
                        }

                        msg = string.Format(
                            "For this current session, do you want to continue to assign the new Waste Profile to Containers of the current Waste Profile?{0}{0}Current:{0}{1}{0}{0}New:{0}{2}",
                            Environment.NewLine,
                            vm.currentWasteProfileObject.ValueDescription,
                            vm.newWasteProfileObject.ValueDescription);
                        alertResult = await DisplayAlert("", msg, Localize.GetString("Yes"), Localize.GetString("No"));
                        if (alertResult)
                        {
                            // Only the flag is set here; this method adds nothing to
                            // WasteProfilesToAlter.
                            vm.saveTheNewWasteProfileToBeUsedGoingForward = true;
                        }
                    }
                }

                // Returns blank on success or the ID of the failing container; success shows no
                // alert.
                var unitID = await vm.acceptSpecifiedUnits();
                if (string.IsNullOrWhiteSpace(unitID))
                {
                    msg = "";
                }
                else
                {
                    msg = string.Format(
                        "There was an error processing the containers.{0}{0}The error occurred processing the Container ID ({1}).",
                        Environment.NewLine,
                        unitID);
                }
                if (!string.IsNullOrWhiteSpace(msg))
                {
                    await DisplayAlert("", msg, Localize.GetString("Ok"));
                }

                // Runs after both success and the error alert; the early returns above skip it,
                // which leaves the scanned container in place.
                vm.SyncUpdates();
                vm.resetValuesForNextContainer();
                ClearInputs();
                uiUnitID.Focus();
            }
            finally
            {
                btnAcceptUnit.Clicked += ButtonClicked_AcceptUnit;
            }
        }

        //**************************************************************

        private async void ButtonClicked_RejectUnit(object s, EventArgs e)
        {
            try
            {
                // Detached for the same reason as the accept button and reattached in the finally
                // block.
                btnRejectUnit.Clicked -= ButtonClicked_RejectUnit;

                if (vm.listUnitObjects.Count() == 0)
                {
                    msg = Localize.GetString("No_container_has_been_specified");
                    await DisplayAlert("", msg, Localize.GetString("Ok"));
                    return;
                }

                // Same return convention as acceptSpecifiedUnits, but here success also shows an
                // alert.
                var unitID = await vm.rejectSpecifiedUnits();
                if (string.IsNullOrWhiteSpace(unitID))
                {
                    msg = string.Format(
                        "Container has been REJECTED.",
                        vm.listUnitObjects.Count().ToString().Trim());
                }
                else
                {
                    msg = string.Format(
                        "There was an error processing the containers.{0}{0}The error occurred processing the Container ID ({1}).",
                        Environment.NewLine,
                        unitID);
                }

                await DisplayAlert("", msg, Localize.GetString("Ok"));

                // Sync, reset, clear and refocus run whether or not a container failed.
                vm.SyncUpdates();
                vm.resetValuesForNextContainer();
                ClearInputs();
                uiUnitID.Focus();
            }
            finally
            {
                btnRejectUnit.Clicked += ButtonClicked_RejectUnit;
            }
        }

        //**************************************************************
        
        private void ClearInputs()
        {
            // Clears the entry and the per-container selections; this method itself leaves the
            // target zone, shipment and session lists untouched.
            uiUnitID.Text = "";
            vm.unitObject = null;
            vm.newWasteProfileObject = null;
            vm.currentWasteProfileObject = null;
            vm.currentWasteProfileText = "";
            vm.newWeightVolume = 0;
            vm.newUOMObject = null;
        }

        //**************************************************************
    }
}
