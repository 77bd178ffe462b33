/*
 * Drives the basic step of creating a waste record, with every value written into a
 * CreateWasteViewModel that the page also binds to. At construction it applies configured defaults
 * for zones, waste code, storage unit and unit type. After that it reacts to scanned or picked
 * QRCodeData by setting view-model values, showing alerts and clearing selections that are
 * rejected. validateStorageUnit is the central path: it looks the unit up (optionally in history),
 * handles receiving back a shipped permanent container and site mismatches, then fills in UOM,
 * quantities, waste code and zones. The picker handlers send any scan carrying a unit ID to
 * validateStorageUnit when auto-create is off, and the containerChanged flag links validation to
 * the compliance-date controls.
 */
using System;
using System.Collections.Generic;
using HazMat.DataObjects;
using HazMat.Clients.Portable;
using Xamarin.Forms;
using HazMat.Utils.Helpers;
using HazMat.DataObjects.HelperObjects;

namespace HazMat.Clients.UI.Pages.HazMat
{
    public partial class CreateWasteBasicPage : ContentPage
    {
        /// <summary>
        /// Set once by the second constructor; because the ref argument is copied into this field,
        /// later reassignment of the caller's variable does not reach the page.
        /// </summary>
        CreateWasteViewModel vm;
        /// <summary>
        /// Index positions matter: 0 and 1 are passed to LoadWasteCodesCommand as the filter, and a
        /// third entry at index 2 is handled specially by WasteFilterChange.
        /// </summary>
        List<string> BtnOptions;
        /// <summary>
        /// Scratch buffer for composing multi-part alert text.
        /// </summary>
        string msg;
        /// <summary>
        /// Set after a storage unit is validated so the next SetTheComplianceDatePicker resets the
        /// compliance date; that method clears it again.
        /// </summary>
        bool containerChanged;
        /// <summary>
        /// Re-entrancy guard so that overlapping triggers (Completed and Unfocused, or a redirect
        /// from another picker) run only one validation at a time.
        /// </summary>
        bool validating;

        /// <summary>
        /// Builds the first two filter labels before InitializeComponent; Device.OnPlatform takes
        /// iOS, Android and Windows Phone values in that order, so the icon is set only on iOS and
        /// the side padding is 10 except on the third platform.
        /// </summary>
        public CreateWasteBasicPage()
        {
            BtnOptions = new List<string> { Localize.GetString("All_Waste"), Localize.GetString("For_Zone") };
            InitializeComponent();
            Icon = (FileImageSource)Device.OnPlatform("home.png", "", "");
            Padding = new Thickness(Device.OnPlatform(10, 10, 0), 20, Device.OnPlatform(10, 10, 0), 5);
        }

        /// <summary>
        /// Chains to the default constructor so BtnOptions exists before Add. ValidateTheParameters
        /// is async void and not awaited, so the code below runs as soon as it reaches its first
        /// await that does not complete synchronously, and its alerts can appear after the
        /// constructor returns.
        /// </summary>
        public CreateWasteBasicPage(ref CreateWasteViewModel vm) : this()
        {
            this.vm = vm;
            BindingContext = vm;
            ValidateTheParameters();

            // The Last_Waste option is appended as index 2 only when the view model offers a last
            // waste and units are not auto-created; the flag may still be switched off later by
            // ValidateTheParameters.
            if (vm.LastWaste && !vm.newWaste.gbParamFLAGAutoCreateStorageUnit)
            {
                BtnOptions.Add(Localize.GetString("Last_Waste"));
            }

            // Assigned after the optional Add so the group shows all the options.
            btnGroup.Items = BtnOptions;

            ebStorageUnit.Focus();
        }

        /// <summary>
        /// Fire-and-forget from WasteFilterChange; looks up the waste code from the current unit's
        /// HZ_LastWaste and alerts if it is not found, or alerts separately when no storage unit is
        /// set at all.
        /// </summary>
        async void populateLastWaste()
        {
            if (vm.newWaste.storageUnitObject != null)
            {
                var result = await vm.setWasteCodeByString(vm.newWaste.storageUnitObject.HZ_LastWaste);
                if (!result)
                {
                    await DisplayAlert("", Localize.GetString("Profile_ID_does_not_exist"), Localize.GetString("Ok"));
                }
            }
            else
            {
                await DisplayAlert("", Localize.GetString("No_Last_Waste_could_be_found_for_this_Storage_Unit"), Localize.GetString("Ok"));
            }
        }

        /// <summary>
        /// A null scan or selection clears the unit-type picker; otherwise the type is applied, the
        /// maximum quantity is recomputed and the compliance-date controls are refreshed.
        /// </summary>
        void StorageUnitTypeChange(object s, QRCodeData qrCode)
        {
            if (qrCode == null || qrCode.SelectedItem == null)
            {
                pUnitType.SelectedItem = null;
                return;
            }
            pUnitType.SelectedItem = (HZP_Storage_Unit_Types)qrCode.SelectedItem;
            vm.setStorageUnitTypeMazQty();
            SetTheComplianceDatePicker();
        }

        void TextChanged_UserComment(object s, EventArgs e)
        {
            // Keeps the editor showing an empty string instead of leaving stale text when the
            // model's comment is null.
            if (vm.newWaste.UserComment == null)
            {
                editorUserComment.Text = "";
            }
        }

        /// <summary>
        /// Index 2 (Last waste) loads the full list with filter 0 before selecting the last waste,
        /// so that code is in the list; indexes 0 and 1 are passed straight through.
        /// </summary>
        void WasteFilterChange(object s, EventArgs e)
        {
            ButtonGroup btns = (ButtonGroup)s;
            if (btns.SelectedIndex == 2)
            {
                vm.LoadWasteCodesCommand.Execute(0);
                populateLastWaste();
            }
            else
            {
                vm.LoadWasteCodesCommand.Execute(btns.SelectedIndex);
            }
        }

        /// <summary>
        /// Handler for the storage-unit entry and for redirected scans. Each exit path, including
        /// the early returns, goes through finally, which reattaches the entry handlers and clears
        /// the guard.
        /// </summary>
        async void validateStorageUnit(object s, QRCodeData qrCode)
        {
            if (validating) { return; }
            validating = true;

            // Cleared first so the later history branch only ever sees a record loaded by this
            // call.
            vm.StorageUnitHistoryObject = null;
            try
            {
                // Detached so that focus changes while an alert is open do not start another
                // validation.
                ebStorageUnit.Unfocused -= validateStorageUnit;
                ebStorageUnit.Completed -= validateStorageUnit;
                // The type picker is re-enabled here and only disabled again once a known unit
                // supplies its type.
                pUnitType.IsEnabled = true;
                pUnitType.SetBinding(IsEnabledProperty, "IsNotBusy");

                // A scan error or empty input clears the unit and stops; the type picker stays
                // enabled.
                if (!String.IsNullOrWhiteSpace(qrCode.ErrorMessage) || String.IsNullOrWhiteSpace(qrCode.OriginalInputValue))
                {
                    vm.StorageUnitObject = null;
                    return;
                }

                // Prefers the parsed UnitID over the raw input and writes it back into the entry,
                // so the user sees the ID that is actually looked up.
                String unitID = qrCode.OriginalInputValue;
                if (!String.IsNullOrWhiteSpace(qrCode.UnitID))
                {
                    unitID = qrCode.UnitID;
                }
                ebStorageUnit.Text = unitID;
                // Passed as true to the first lookup, then reused to hold whether the container's
                // site matches the user's site; the comparison ignores case and surrounding
                // spaces, so " site1 " equals "SITE1".
                var checkGlobalSite = true;
                var unitExistsInHistory = false;
                DateTime? dateShipped = null;
                var unitExists = await vm.setStorageUnitByString(unitID, checkGlobalSite);
                // The history lookup is tried only when the active lookup failed and receiving
                // shipped containers back is allowed.
                if (!unitExists && vm.newWaste.PARAM_AllowReceiveBackShippedContainer)
                {
                    unitExistsInHistory = await vm.setStorageUnitFromHistoryByString(unitID);
                }

                if (!unitExists && !unitExistsInHistory)
                {
                    // An unknown unit is rejected unless any unit ID is allowed; when it is
                    // allowed, execution skips the checks below and leaves the type picker
                    // editable.
                    if (!vm.newWaste.gbPARAM_AllowAnyUnitID)
                    {
                        pUnitType.SetBinding(IsEnabledProperty, "IsNotBusy");
                        await DisplayAlert("", Localize.GetString("Storage_Unit_does_not_exist"), Localize.GetString("Ok"));
                        vm.StorageUnitObject = null;
                        vm.StorageUnitType = null;
                        return;
                    }
                }
                else
                {
                    // The ship date and unit type come from whichever record was found, the active
                    // unit or its history entry.
                    if (unitExists)
                    {
                        dateShipped = vm.StorageUnitObject.HZ_DateTimeShipped;
                        await vm.setStorageUnitTypeByString(vm.StorageUnitObject.HZ_UnitType);
                    }
                    else
                    {
                        dateShipped = vm.StorageUnitHistoryObject.HZ_DateTimeShipped;
                        await vm.setStorageUnitTypeByString(vm.StorageUnitHistoryObject.HZ_UnitType);
                    }
                    checkGlobalSite = vm.ContainersSiteObject.HZ_Site.ToUpper().Trim() == Globals.user.HZ_Site.ToUpper().Trim();
                    pUnitType.IsEnabled = false;
                    // Counts as shipped when the active unit has a ship date or the unit was found
                    // only in history.
                    if ((unitExists && vm.StorageUnitObject.HZ_DateTimeShipped.HasValue) || unitExistsInHistory)
                    {
                        // Receive-back is offered only when the parameter is on and the unit
                        // type's permanent flag is "Y" (any case). The message is the ship date
                        // (two spaces between date and time), a blank line, and the question; when
                        // the sites differ it also names the container's current site.
                        if (vm.newWaste.PARAM_AllowReceiveBackShippedContainer &&
                            vm.StorageUnitType?.HZ_PermanentUnit?.ToUpper() == "Y")
                        {
                            msg = String.Format(Localize.GetString("Container_Shipped_On_X"), dateShipped.Value.ToString("dd-MMM-yyyy  HH:mm"));
                            if (checkGlobalSite)
                            {
                                msg += String.Format("{0}{0}", Environment.NewLine);
                                msg += Localize.GetString("QUESTION_Receive_back_this_permanent_Container");
                            }
                            else
                            {
                                msg += String.Format("{0}{0}", Environment.NewLine);
                                msg += String.Format(Localize.GetString("MSG_Container_current_site_is_X"), vm.ContainersSiteObject.HZ_Description);
                                msg += String.Format("{0}{0}", Environment.NewLine);
                                msg += String.Format(Localize.GetString("QUESTION_Receive_back_this_permanent_Container_into_your_site_X"),
                                    Globals.site.HZ_Description);
                            }
                            // Every returned message is shown in turn, and any message typed OK
                            // marks success; an empty list counts as a failure and clears the
                            // unit.
                            if (await DisplayAlert("", msg, Localize.GetString("Yes"), Localize.GetString("No")))
                            {
                                var successful = false;
                                var msgActions = await vm.PerformReceiveContainerBackOperation();
                                if (msgActions.Count > 0)
                                {
                                    foreach (var msgAction in msgActions)
                                    {
                                        if (msgAction.Type != null && msgAction.Type == (int)Msg_Action_Types.OK)
                                        {
                                            successful = true;
                                        }
                                        await DisplayAlert("", msgAction.Message, Localize.GetString("Ok"));
                                    }
                                }

                                if (successful)
                                {
                                    // After a successful receive-back the unit is reloaded without
                                    // the global-site check; if that reload fails the selection is
                                    // cleared.
                                    checkGlobalSite = false;
                                    if (!await vm.setStorageUnitByString(unitID, checkGlobalSite))
                                    {
                                        vm.StorageUnitObject = null;
                                        vm.StorageUnitType = null;
                                        return;
                                    }
                                }
                                else
                                {
                                    vm.StorageUnitObject = null;
                                    vm.StorageUnitType = null;
                                    return;
                                }
                            }
                            else
                            {
                                // Declining the receive-back rejects the unit.
                                vm.StorageUnitObject = null;
                                vm.StorageUnitType = null;
                                return;
                            }
                        }
                        else
                        {
                            // Shipped but not eligible for receive-back: the user is only informed
                            // and validation continues.
                            msg = String.Format(Localize.GetString("Container_Shipped_On_X"), dateShipped.Value.ToString("dd-MMM-yyyy  HH:mm"));
                            await DisplayAlert("", msg, Localize.GetString("Ok"));
                        }
                    }
                    else
                    {
                        // Same site comparison as above: a unit that is not shipped but belongs to
                        // another site is rejected.
                        if (vm.ContainersSiteObject.HZ_Site.ToUpper().Trim() != Globals.user.HZ_Site.ToUpper().Trim())
                        {
                            msg = String.Format(Localize.GetString("MSG_Container_not_belong_your_site_X_belongs_to_site_X"), Globals.site.HZ_Description, vm.ContainersSiteObject.HZ_Description);
                            await DisplayAlert("", msg, Localize.GetString("Ok"));
                            vm.StorageUnitObject = null;
                            vm.StorageUnitType = null;
                            return;
                        }
                    }
                    // Reached only for a found unit that passed the shipping and site checks; the
                    // UOM is settled before the current and maximum quantities are filled in.
                    vm.DetermineAndSetTheUOMToUseForUnit();
                    await vm.setStorageUnitCurQty();
                    vm.setStorageUnitTypeMazQty();
                }
                // Also reached for an unknown unit accepted because any unit ID is allowed.
                containerChanged = true;
                SetTheComplianceDatePicker();

                // The waste code is taken from the unit's last waste when it has one, otherwise
                // from the scan.
                if (vm.StorageUnitObject != null && !string.IsNullOrWhiteSpace(vm.StorageUnitObject.HZ_LastWaste))
                {
                    await vm.setWasteCodeByString(vm.StorageUnitObject.HZ_LastWaste);
                }
                else if (!String.IsNullOrWhiteSpace(qrCode.WasteCode))
                {
                    await vm.setWasteCodeByString(qrCode.WasteCode);
                }

                // For an active unit its own zone wins over the scanned zone; for a history-only
                // or unknown unit only the scanned zone is used. Both the move and create zones
                // always receive the same value.
                if (unitExists)
                {
                    if(!String.IsNullOrWhiteSpace(vm.StorageUnitObject.HZ_Zone))
                    {
                        await vm.setMoveZoneByString(vm.StorageUnitObject.HZ_Zone);
                        await vm.setCreateZoneByString(vm.StorageUnitObject.HZ_Zone);
                    }
                    else if (!String.IsNullOrWhiteSpace(qrCode.ZoneID))
                    {
                        await vm.setMoveZoneByString(qrCode.ZoneID);
                        await vm.setCreateZoneByString(qrCode.ZoneID);
                    }
                }
                else if (!String.IsNullOrWhiteSpace(qrCode.ZoneID))
                {
                    await vm.setMoveZoneByString(qrCode.ZoneID);
                    await vm.setCreateZoneByString(qrCode.ZoneID);
                }
            }
            finally
            {
                // Reattaching here keeps the entry live on every path, including exceptions.
                ebStorageUnit.Unfocused += validateStorageUnit;
                ebStorageUnit.Completed += validateStorageUnit;
                validating = false;
            }
        }

        /// <summary>
        /// A null scan or selection clears the waste-code picker.
        /// </summary>
        async void WasteCodeChange(object s, QRCodeData qrCode)
        {
            if (qrCode == null || qrCode.SelectedItem == null)
            {
                pWasteCode.SelectedItem = null;
                return;
            }

            // When units are not auto-created, a scan that carries a unit ID is treated as a
            // storage-unit scan; validateStorageUnit is not awaited.
            if (!vm.newWaste.gbParamFLAGAutoCreateStorageUnit && !String.IsNullOrWhiteSpace(qrCode.UnitID))
            {
                validateStorageUnit(s, qrCode);
                return;
            }

            pWasteCode.SelectedItem = (HZP_Waste_Master)qrCode.SelectedItem;
            if (vm.WasteCode != null)
            {
                // The waste code's unit type is used only when no unit type is set yet.
                if (vm.newWaste.storageUnitType == null && vm.WasteCode.HZ_UnitType != null)
                {
                    await vm.setStorageUnitTypeByString(vm.WasteCode.HZ_UnitType);
                }
                // UOM choice by quantified status. Unquantified waste gets the percentage UOM
                // unless unquantified waste is being created. Quantified waste with no UOM or the
                // percentage UOM gets the locked waste UOM if it is set and is not percentage,
                // otherwise the waste code's UOM. For example, a quantified entry showing the
                // percentage UOM, with no lock, switches to the waste code's UOM, such as KG.
                if (vm.newWaste.QuantifiedStatusOfWasteInUnit == Enums.eUnitWasteQuantifiedStatus.UnQuantified)
                {
                    if (!vm.IsCreatingUnquantifiedWaste())
                    {
                        await vm.setUOMByString(Globals.PercentageUom.ToUpper().Trim());
                    }
                }
                else if (vm.newWaste.QuantifiedStatusOfWasteInUnit == Enums.eUnitWasteQuantifiedStatus.Quantified)
                {
                    if (vm.newWaste.UOM == null ||
                        vm.newWaste.UOM.HZ_UOM.ToUpper().Trim() == Globals.PercentageUom.ToUpper().Trim())
                    {
                        if (vm.newWaste.gbWasteUOMMayNotChange &&
                            !String.IsNullOrWhiteSpace(vm.newWaste.gsWasteUOM) &&
                            vm.newWaste.gsWasteUOM.ToUpper().Trim() != Globals.PercentageUom.ToUpper().Trim())
                        {
                            await vm.setUOMByString(vm.newWaste.gsWasteUOM);
                        }
                        else
                        {
                            await vm.setUOMByString(vm.WasteCode.HZ_UOM);
                        }
                    }
                    else if (vm.newWaste.gbWasteUOMMayNotChange &&
                        !String.IsNullOrWhiteSpace(vm.newWaste.gsWasteUOM) &&
                        vm.newWaste.gsWasteUOM.ToUpper().Trim() != Globals.PercentageUom.ToUpper().Trim() &&
                        vm.newWaste.UOM.HZ_UOM.ToUpper().Trim() != vm.newWaste.gsWasteUOM.ToUpper().Trim())
                    {
                        await vm.setUOMByString(vm.newWaste.gsWasteUOM);
                    }
                    else
                    {
                        if (vm.newWaste.UOM.HZ_UOM.ToUpper().Trim() != vm.newWaste.wasteCode.HZ_UOM.ToUpper().Trim())
                        {
                            await vm.setUOMByString(vm.WasteCode.HZ_UOM);
                        }
                    }
                }
                else
                {
                    // Any other status: the locked UOM wins when one is set, otherwise the waste
                    // code's UOM is applied whenever the current one is missing or different.
                    if (vm.newWaste.gbWasteUOMMayNotChange &&
                        !String.IsNullOrWhiteSpace(vm.newWaste.gsWasteUOM))
                    {
                        if (vm.newWaste.UOM == null ||
                            vm.newWaste.UOM.HZ_UOM.ToUpper().Trim() != vm.newWaste.gsWasteUOM.ToUpper().Trim())
                        {
                            await vm.setUOMByString(vm.newWaste.gsWasteUOM);
                        }
                    }
                    else
                    {
                        if (vm.newWaste.UOM == null || vm.newWaste.UOM.HZ_UOM.ToUpper().Trim() != vm.newWaste.wasteCode.HZ_UOM.ToUpper().Trim())
                        {
                            await vm.setUOMByString(vm.WasteCode.HZ_UOM);
                        }
                    }

                }
            }
            // A zone carried by the scan sets both the move and create zones, whether or not a
            // waste code was applied.
            if (!String.IsNullOrWhiteSpace(qrCode.ZoneID))
            {
                await vm.setMoveZoneByString(qrCode.ZoneID);
                await vm.setCreateZoneByString(qrCode.ZoneID);
            }
        }

        /// <summary>
        /// A null scan or selection clears the zone picker; scans with a unit ID are redirected as
        /// in WasteCodeChange.
        /// </summary>
        async void UnitZoneChange(object s, QRCodeData qrCode)
        {
            if (qrCode == null || qrCode.SelectedItem == null)
            {
                pZones.SelectedItem = null;
                return;
            }

            if (!vm.newWaste.gbParamFLAGAutoCreateStorageUnit && !String.IsNullOrWhiteSpace(qrCode.UnitID))
            {
                validateStorageUnit(s, qrCode);
                return;
            }

            var selectedZone = (HZP_Zone)qrCode.SelectedItem;
            pZones.SelectedItem = selectedZone;
            // The zone type is refreshed before the compliance-date controls, which are recomputed
            // from the view model.
            await vm.setZoneTypeObject();
            SetTheComplianceDatePicker();

            // When the creation zone is not prompted, this zone drives the default waste codes;
            // index 1 of the filter group (For_Zone) restricts them to the zone.
            if (!vm.newWaste.gbPromptZoneCreated)
            {
                if (btnGroup.SelectedIndex == 1)
                {
                    await vm.getDefaultWasteCodes(selectedZone.HZ_Zone, true);
                }
                else
                {
                    await vm.getDefaultWasteCodes(selectedZone.HZ_Zone, false);
                }
            }
        }

        /// <summary>
        /// The waste code from the zone's HZ_Waste is applied only when none has been chosen yet;
        /// the default waste codes are then always reloaded, filtered by zone when index 1 is
        /// selected.
        /// </summary>
        async void CreationZoneChange(object s, QRCodeData qrCode)
        {
            if (qrCode == null || qrCode.SelectedItem == null)
            {
                pZoneCreated.SelectedItem = null;
                return;
            }

            if (!vm.newWaste.gbParamFLAGAutoCreateStorageUnit && !String.IsNullOrWhiteSpace(qrCode.UnitID))
            {
                validateStorageUnit(s, qrCode);
                return;
            }

            var selectedZone = (HZP_Zone)qrCode.SelectedItem;
            pZoneCreated.SelectedItem = selectedZone;
            if (vm.newWaste.wasteCode == null && selectedZone.HZ_Waste != null)
            {
                await vm.setWasteCodeByString(selectedZone.HZ_Waste);
            }

            if (btnGroup.SelectedIndex == 1)
            {
                await vm.getDefaultWasteCodes(selectedZone.HZ_Zone, true);
            }
            else
            {
                await vm.getDefaultWasteCodes(selectedZone.HZ_Zone, false);
            }
        }

        /// <summary>
        /// Picker visibility follows DisplayComplianceDatePicker. A selected unit that already has
        /// a compliance date locks the picker to that date. Otherwise, a shown picker is enabled
        /// and reset to now if the container just changed or no date is set.
        /// </summary>
        private void SetTheComplianceDatePicker()
        {
            if (vm.DisplayComplianceDatePicker())
            {
                lblComDate.IsVisible = true;
                dpComDate.IsVisible = true;
            }
            else
            {
                lblComDate.IsVisible = false;
                dpComDate.IsVisible = false;
            }

            if (vm.StorageUnitObject != null && vm.StorageUnitObject.HZ_DateTimeCompliance.HasValue)
            {
                // Don't allow the user the change it if they selected an existing container
                dpComDate.IsEnabled = false;
                vm.ComplianceDate = vm.StorageUnitObject.HZ_DateTimeCompliance.Value;
            }
            else if (vm.DisplayComplianceDatePicker())
            {
                dpComDate.IsEnabled = true;
                if (containerChanged || !vm.newWaste.ComplianceDate.HasValue)
                {
                    vm.ComplianceDate = DateTime.Now;
                }
            }
            // Cleared on every call, so only the first refresh after a unit validation resets the
            // date to now.
            containerChanged = false;
        }

        /// <summary>
        /// Applies configured defaults one after another, awaiting each alert so they appear in
        /// sequence. The creation zone comes from the waste-zone parameter, or from the user's zone
        /// when that parameter is null or empty.
        /// </summary>
        private async void ValidateTheParameters()
        {
            var defaultZoneref = Globals.user.HZ_Zone;
            if (vm.newWaste.gsWasteZone != "" && vm.newWaste.gsWasteZone != null)
            {
                defaultZoneref = vm.newWaste.gsWasteZone;
            }

            if (!await vm.setCreateZoneByString(defaultZoneref))
            {
                await DisplayAlert("", Localize.GetString("Zone_does_not_exist"), Localize.GetString("Ok"));
            }

            // When the creation zone is not prompted, it is set again from the same reference and
            // its picker is hidden only if that succeeds. When it is prompted, the picker is shown
            // and the zone is set again only when a waste-zone parameter exists.
            if (vm.newWaste.gbPromptZoneCreated == false)
            {
                defaultZoneref = Globals.user.HZ_Zone;
                if (vm.newWaste.gsWasteZone != "" && vm.newWaste.gsWasteZone != null)
                {
                    defaultZoneref = vm.newWaste.gsWasteZone;
                }

                if (!await vm.setCreateZoneByString(defaultZoneref))
                {
                    await DisplayAlert("", Localize.GetString("Zone_does_not_exist"), Localize.GetString("Ok"));
                }
                else
                {
                    pZoneCreated.IsVisible = false;
                    lblZoneCreated.IsVisible = false;
                }
            }
            else
            {
                pZoneCreated.IsVisible = true;
                lblZoneCreated.IsVisible = true;

                defaultZoneref = Globals.user.HZ_Zone;
                if (vm.newWaste.gsWasteZone != "" && vm.newWaste.gsWasteZone != null)
                {
                    defaultZoneref = vm.newWaste.gsWasteZone;
                    if (!await vm.setCreateZoneByString(defaultZoneref))
                    {
                        await DisplayAlert("", Localize.GetString("Zone_does_not_exist"), Localize.GetString("Ok"));
                    }
                }
            }

            // The move zone uses its parameter unless it is empty or "PROMPT", in which case the
            // user's zone is used.
            defaultZoneref = Globals.user.HZ_Zone;
            if (vm.newWaste.gsParamMOVE_TO_ZONE != "" && vm.newWaste.gsParamMOVE_TO_ZONE != null && vm.newWaste.gsParamMOVE_TO_ZONE != "PROMPT")
            {
                defaultZoneref = vm.newWaste.gsParamMOVE_TO_ZONE;
            }

            if (!await vm.setMoveZoneByString(defaultZoneref))
            {
                await DisplayAlert("", Localize.GetString("Zone_does_not_exist"), Localize.GetString("Ok"));
            }

            if (vm.newWaste.gsWasteCode != "" && vm.newWaste.gsWasteCode != null)
            {
                if (!await vm.setWasteCodeByString(vm.newWaste.gsWasteCode))
                {
                    await DisplayAlert("", Localize.GetString("Profile_ID_does_not_exist"), Localize.GetString("Ok"));
                }
            }

            // Auto-creating units conflicts with a preset storage unit; after an alert,
            // auto-create is turned off and the preset unit is loaded below.
            if (vm.newWaste.gbParamFLAGAutoCreateStorageUnit && !String.IsNullOrWhiteSpace(vm.newWaste.gsStorageUnit))
            {
                await DisplayAlert(Localize.GetString("Invalid_Parameter_Setup"), Localize.GetString("Invalid_Parameter_Setup_Message"), Localize.GetString("Ok"));
                vm.newWaste.gbParamFLAGAutoCreateStorageUnit = false;
            }

            // With auto-create on, the entry shows a fixed label, cannot be edited, and last-waste
            // selection is disabled.
            if (vm.newWaste.gbParamFLAGAutoCreateStorageUnit)
            {
                ebStorageUnit.Text = Localize.GetString("Auto_Generated");
                ebStorageUnit.IsEnabled = false;
                vm.newWaste.gbAllowSelectLastWaste = false;
            }
            // A preset unit is loaded without the global-site check, and its type picker is locked
            // when the lookup succeeds.
            if (!String.IsNullOrWhiteSpace(vm.newWaste.gsStorageUnit))
            {
                if (!await vm.setStorageUnitByString(vm.newWaste.gsStorageUnit, false))
                {
                    await DisplayAlert("", Localize.GetString("Storage_Unit_does_not_exist"), Localize.GetString("Ok"));
                }
                else
                {
                    pUnitType.IsEnabled = false;
                }
            }
            if (vm.newWaste.gsStorageUnitType != "" && vm.newWaste.gsStorageUnitType != null)
            {
                if (!await vm.setStorageUnitTypeByString(vm.newWaste.gsStorageUnitType))
                {
                    await DisplayAlert("", Localize.GetString("Storage_Unit_Type_does_not_exist"), Localize.GetString("Ok"));
                }
            }

            // The container-type label and picker are shown only when the parameter asks for the
            // tracked item's container type.
            if (!vm.newWaste.gbPARAMPromptForTheContainerTypeOfTheTrackedItem)
            {
                lblConType.IsVisible = false;
                pConType.IsVisible = false;
            }
            else
            {
                lblConType.IsVisible = true;
                pConType.IsVisible = true;
            }
        }
    }
}
