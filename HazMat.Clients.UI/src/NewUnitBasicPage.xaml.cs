/*
 * Drives a Xamarin.Forms page that registers new waste storage units. It gathers a unit ID (typed
 * or scanned), a unit type, a waste code and a zone, then submits one or more units through
 * NewUnitViewModel. The constructors set the view model as the binding context and then run
 * ValidateTheParameters, which applies the settings held in vm.newUnit to hide groups, lock fields
 * and preselect defaults. The scan and picker handlers push barcode data into the view model and
 * lock the pickers whose value came from the label or from an existing unit.
 * ContainerIDHasBeenValidated becomes true only when validateStorageUnit finishes, and
 * performTransaction requires it before creating anything.
 */
using System;
using System.Collections.Generic;
using HazMat.Clients.Portable; using HazMat.Utils.Helpers;
using System.Linq;
using System.Threading.Tasks;
using Xamarin.Forms;
using HazMat.DataObjects;
using HazMat.DataObjects.HelperObjects;
using HazMat.Clients.UI.Helpers;

namespace HazMat.Clients.UI.Pages.HazMat
{
    public partial class NewUnitBasicPage : ContentPage
    {
        /// <summary>
        /// View model shared with the XAML bindings. It stays null when only the parameterless
        /// constructor runs, which is why UpdatePage uses null-conditional access.
        /// </summary>
        NewUnitViewModel vm;
        /// <summary>
        /// Scratch text for alerts, reused across performTransaction runs.
        /// </summary>
        string msg = "";
        /// <summary>
        /// Labels for the waste-filter button group. Their positions are the SelectedIndex values
        /// that WasteFilterChange and UnitZoneChange read: 0 for all waste, 1 for the zone filter.
        /// </summary>
        List<string> BtnOptions;
        /// <summary>
        /// Re-entry guard for validateStorageUnit, which awaits several view-model calls. Every
        /// exit path resets it so that later scans are not ignored.
        /// </summary>
        bool validating = false;

        public NewUnitBasicPage()
        {
            // Built before InitializeComponent but assigned after it, because btnGroup only exists
            // once the XAML has loaded.
            BtnOptions = new List<string> { Localize.GetString("All_Waste"), Localize.GetString("For_Zone") };
            
            InitializeComponent();

            Icon = Device.OnPlatform("home.png", "", "");
            btnGroup.Items = BtnOptions;
            pUnitType.DisplayStyle = DisplayType.Description;
            ebStorageUnit.Focus();
        }

        /// <summary>
        /// Runs the parameterless constructor first so the controls exist. It then builds the view
        /// model from the applet parameters and adds a Done toolbar item that calls
        /// performTransaction.
        /// </summary>
        public NewUnitBasicPage(String displayName, List<HZP_MobileMenusAppletDetails> appParams) : this()
        {
            vm = new NewUnitViewModel(Navigation, appParams);
            BindingContext = vm;

            Padding = new Thickness(Device.OnPlatform(10, 10, 10), 20, Device.OnPlatform(10, 10, 10), 5);
            Title = displayName;
            var done = new ToolbarItem()
            {
                Text = Localize.GetString("LABEL_Done"),
                Command = new Command(() => {
                    performTransaction();
                }),
                Icon = Device.OnPlatform("", "", "createAction.png")
            };
            this.ToolbarItems.Add(done);

            // Needs vm and BindingContext to be set first. As an async void call, it runs only up
            // to its first pending await before this constructor returns, and the remaining steps
            // complete afterwards.
            ValidateTheParameters();
        }

        /// <summary>
        /// Reuses a view model supplied by the caller, so entered values live in that shared
        /// object. Unlike the other constructor, it adds no Done item and uses zero side padding
        /// for the third platform.
        /// </summary>
        public NewUnitBasicPage(ref NewUnitViewModel vm) : this()
        {
            this.vm = vm;
            BindingContext = vm;

            Padding = new Thickness(Device.OnPlatform(10, 10, 0), 20, Device.OnPlatform(10, 10, 0), 5);

            ValidateTheParameters();
        }

        async void performTransaction()
        {
            // Ignores taps while a previous run is busy, and until validateStorageUnit has
            // accepted the current unit ID.
            if (vm.IsBusy || !vm.ContainerIDHasBeenValidated) {
                return;
            }

            vm.IsBusy = true;

            // IsFirstCall is true only for the first PerformNewUnitOperation call. It turns false
            // once the first returned action is handled, so later units in a batch get false.
            var IsFirstCall = true;
            var NumberOfContainersCreated = 0;
            var ContinueAutoGenLoop = true;

            for (var unitCounter = 1; unitCounter <= vm.NumberOfContainersToAutogen; unitCounter++) {
                var successful = false;

                var actions = await vm.PerformNewUnitOperation(IsFirstCall);

                if (actions.Count > 0)
                {
                    foreach (var a in actions)
                    {
                        // An action of Type 0 counts as a created unit, and any other type is
                        // reported as an error for this unit. Once successful is set, it stays
                        // true for the rest of this unit's actions.
                        if (a.Type == 0)
                        {
                            NumberOfContainersCreated++;
                            successful = true;
                        }

                        if (successful) {
                            // Success messages appear only in single-unit runs; a batch gets one
                            // summary after the loop instead.
                            if (vm.NumberOfContainersToAutogen == 1) {
                                await DisplayAlert("", a.Message, Localize.GetString("Ok"));
                            }
                        }
                        else if (unitCounter <= vm.NumberOfContainersToAutogen - 1) {
                            // Before the last unit, the user may stop the batch. For example, with
                            // 3 units, a failure on unit 2 shows "Error processing Container (2 of
                            // 3)" with Yes/No, and No ends both loops.
                            msg = string.Format("Error processing Container ({1} of {2}).{0}{0}{3}{0}{0}Do you want to proceed to process the remaining Containers?", Environment.NewLine, unitCounter.ToString(), vm.NumberOfContainersToAutogen.ToString(), a.Message);
                            ContinueAutoGenLoop = await DisplayAlert("", msg, Localize.GetString("Yes"), Localize.GetString("No"));
                        }
                        else {
                            // Reached for a failure on the last unit. A single-unit run, where
                            // unitCounter 1 is never <= 0 above, shows only the returned message.
                            // A batch adds the position, as in (3 of 3).
                            if (vm.NumberOfContainersToAutogen == 1) {
                                await DisplayAlert("", a.Message, Localize.GetString("Ok"));

                            }
                            else {
                                msg = string.Format("Error processing Container ({1} of {2}).{0}{0}{3}", Environment.NewLine, unitCounter.ToString(), vm.NumberOfContainersToAutogen.ToString(), a.Message);
                                await DisplayAlert("", msg, Localize.GetString("Ok"));
                            }
                        }

                        IsFirstCall = false;

                        // Breaking here skips this unit's remaining actions, and the outer check
                        // then skips the remaining units.
                        if (!ContinueAutoGenLoop)
                        {
                            break;
                        }
                    }
                }

                if (!ContinueAutoGenLoop)
                {
                    break;
                }
            }

            // Shown only for batches with at least one success, e.g. "(2 of 3) Containers were
            // created successfully." A batch where nothing was created gets no summary.
            if (vm.NumberOfContainersToAutogen > 1 && NumberOfContainersCreated > 0) {
                msg = string.Format("({0} of {1}) Containers were created successfully.", NumberOfContainersCreated.ToString(), vm.NumberOfContainersToAutogen.ToString());
                await DisplayAlert("", msg, Localize.GetString("Ok"));
            }

            if (NumberOfContainersCreated > 0)
            {
                // Runs only when something was created. A fully failed run keeps the entered
                // values so the user can correct them and retry.
                vm.SyncCreated();

                //need to reset all inputs
                vm.StorageUnit = null;
                vm.StorageUnitObject = null;
                vm.StorageUnitType = null;
                vm.WasteCode = null;
            }

            vm.IsBusy = false;
        }

        protected override async void OnAppearing()
        {
            base.OnAppearing();

            // While this page is shown on Android, the keyboard resizes the window instead of
            // panning. OnDisappearing switches back to Pan.
            if (Device.RuntimePlatform == "Android")
            {
                Xamarin.Forms.PlatformConfiguration.AndroidSpecific.Application.UseWindowSoftInputModeAdjust(Xamarin.Forms.Application.Current.On<Xamarin.Forms.PlatformConfiguration.Android>(), Xamarin.Forms.PlatformConfiguration.AndroidSpecific.WindowSoftInputModeAdjust.Resize);
            }

            this.UpdatePage();

            //just to delay the focus being set, whilst the barcodescanner/entry are drawn
            await Task.Delay(3000);
            ebStorageUnit.Focus();
        }

        protected override void OnDisappearing()
        {
            base.OnDisappearing();

            if (Device.RuntimePlatform == "Android")
            {
                Xamarin.Forms.PlatformConfiguration.AndroidSpecific.Application.UseWindowSoftInputModeAdjust(Xamarin.Forms.Application.Current.On<Xamarin.Forms.PlatformConfiguration.Android>(), Xamarin.Forms.PlatformConfiguration.AndroidSpecific.WindowSoftInputModeAdjust.Pan);
            }
        }

        void UpdatePage()
        {
            bool forceRefresh = false;

            // forceRefresh is always false, so LoadAllCommand runs only when the waste-code list
            // exists and is empty. If vm or WasteCodes is null, the lifted comparison null == 0 is
            // false and nothing loads.
            if (vm?.WasteCodes?.Count == 0 || forceRefresh)
            {
                vm?.LoadAllCommand?.Execute(forceRefresh);
            }
        }

        private void WasteFilterChange(object s, EventArgs e)
        {
            var btnGroup = (ButtonGroup)s;

            // Index 2 shows the picker's button and loads with filter 0. Any other index hides the
            // button and passes the index itself as the filter.
            if (btnGroup.SelectedIndex == 2)
            {
                pWasteCode.HideButton = false;
                vm.LoadWasteCodesCommand.Execute(0);
            }
            else {
                pWasteCode.HideButton = true;
                vm.LoadWasteCodesCommand.Execute(btnGroup.SelectedIndex);
            }
        }

        private void container_TextChanged(object sender, EventArgs e)
        {
            // Any edit to the unit ID voids the earlier check. performTransaction stays blocked
            // until validateStorageUnit succeeds again.
            vm.ContainerIDHasBeenValidated = false;
        }

        private  async void validateStorageUnit(Object s, QRCodeData qrCode)
        {
            if (validating) {
                return;
            }

            validating = true;

            // Set these back to enabled.
            pUnitType.IsEnabled = true;
            // Rebinding after the local assignment hands IsEnabled back to IsNotBusy, which undoes
            // a lock left by an earlier scan. The waste picker is unlocked only when
            // specific-waste labelling is on.
            pUnitType.SetBinding(BindablePicker.IsEnabledProperty, "IsNotBusy");
            if (vm.newUnit.gbLabelASpecificWaste) {
                pWasteCode.IsEnabled = true;
                pWasteCode.SetBinding(BindablePickerWithScan.IsEnabledProperty, "IsNotBusy");
            }

            // A scan error or empty input clears the current unit and stops without marking the ID
            // as validated.
            if (!string.IsNullOrWhiteSpace(qrCode.ErrorMessage) || string.IsNullOrWhiteSpace(qrCode.OriginalInputValue)) {
                vm.StorageUnitObject = null;
                validating = false;
                return;
            }

            // Note:
            // The extracted UnitID might be different to the original input value due to different supported
            // code 128 label formats. The 'OriginalInputValue' is the input value as entered by the user.
            var unitID = qrCode.OriginalInputValue;

            // The parsed UnitID replaces the raw input when present, and the entry is rewritten to
            // show the ID actually used.
            if (!string.IsNullOrWhiteSpace(qrCode.UnitID)) {
                unitID = qrCode.UnitID;
            }
            ebStorageUnit.Text = unitID;

            // Reports whether the ID matches an existing unit. When it does, the checks below read
            // that unit through vm.StorageUnitObject.
            var unitExists = await vm.setStorageUnitByString(unitID);

            // Check 'gbAllowResetExistingUnit'
            if (unitExists && !vm.newUnit.gbAllowResetExistingUnit) {

                // Existing units are rejected unless the settings allow resetting them. The ID is
                // cleared so the user must scan an unused label.
                string msg = Localize.GetString("Unit_X_is_already_in_the_system_Expected_a_label_that_has_not_yet_been_used");

                await DisplayAlert("", String.Format(msg, unitID), Localize.GetString("Ok"));

                vm.StorageUnitObject = null;
                ebStorageUnit.Text = "";
                validating = false;
                return;
            }

            // Check 'HZ_DateTimeShipped'
            if (unitExists) {
                // A unit with a shipped date cannot be reused, even when resets are allowed.
                if (vm.StorageUnitObject.HZ_DateTimeShipped.HasValue) {

                    var msg = String.Format(Localize.GetString("Container_Shipped_On_X"), vm.StorageUnitObject.HZ_DateTimeShipped.Value.ToString("dd-MMM-yyyy  HH:mm"));

                    await DisplayAlert("", msg, Localize.GetString("Ok"));

                    vm.StorageUnitObject = null;
                    ebStorageUnit.Text = "";
                    validating = false;
                    return;
                }
            }

            if (unitExists) {
                // An existing unit fixes the unit type and locks its picker. A new unit receives
                // the default type only when none has been chosen yet.
                await vm.setStorageUnitTypeByString(vm.StorageUnitObject.HZ_UnitType);
                pUnitType.IsEnabled = false;
            }
            else if (vm.StorageUnitType == null && !String.IsNullOrWhiteSpace(vm.newUnit.gsUnitType)) {
                await vm.setStorageUnitTypeByString(vm.newUnit.gsUnitType);
            }

            if (unitExists) {
                // Check 'HZ_LastWaste' -v- 'Barcode Waste'
                if (!string.IsNullOrWhiteSpace(vm.StorageUnitObject.HZ_LastWaste) && !String.IsNullOrWhiteSpace(qrCode.WasteCode) && vm.StorageUnitObject.HZ_LastWaste != qrCode.WasteCode) {

                    // Reuse requires the QR waste code to equal the unit's last waste when both
                    // are present. On a mismatch the unit is dropped and the type picker, locked
                    // above, is unlocked again.
                    var msg = String.Format("This Unit cannot be re-used.{0}{0}The Waste Code ({1}) from the QR Code is different to the Waste Code ({2}) of the Unit's Last Waste.", Environment.NewLine, qrCode.WasteCode, vm.StorageUnitObject.HZ_LastWaste);

                    await DisplayAlert("", msg, Localize.GetString("Ok"));

                    vm.StorageUnitObject = null;
                    ebStorageUnit.Text = "";
                    pUnitType.IsEnabled = true;
                    pUnitType.SetBinding(BindablePicker.IsEnabledProperty, "IsNotBusy");

                    validating = false;
                    return;
                }

                // The unit's last waste takes priority over the QR waste code, and either one
                // locks the waste picker.
                if (!string.IsNullOrWhiteSpace(vm.StorageUnitObject.HZ_LastWaste)) {
                    await vm.setWasteCodeByString(vm.StorageUnitObject.HZ_LastWaste);
                    pWasteCode.IsEnabled = false;
                }
                else if (!string.IsNullOrWhiteSpace(qrCode.WasteCode)) {
                    await vm.setWasteCodeByString(qrCode.WasteCode);
                    pWasteCode.IsEnabled = false;
                }
            }
            else {
                // new Unit...
                if (vm.newUnit.gbLabelASpecificWaste) {
                    // For a new unit, a QR waste code locks the picker. Otherwise the default
                    // specific waste applies only if nothing is picked yet, and the picker stays
                    // editable.
                    if (!String.IsNullOrWhiteSpace(qrCode.WasteCode)) {
                        await vm.setWasteCodeByString(qrCode.WasteCode);
                        pWasteCode.IsEnabled = false;
                    }
                    else if (vm.newUnit.wasteCode == null && !String.IsNullOrWhiteSpace(vm.newUnit.gsDefaultSpecificWaste)) {
                        await vm.setWasteCodeByString(vm.newUnit.gsDefaultSpecificWaste);
                    }
                }
                else {
                    // Without specific-waste labelling, the waste picker stays disabled for new
                    // units.
                    pWasteCode.IsEnabled = false;
                }
            }

            // Whether Unit Exists or New, always set the Zone if 'ZoneID' column contains data.
            // Otherwise, if User change the Waste Code AFTER the Zone, the Zone is automatically changed.
            if (!String.IsNullOrWhiteSpace(qrCode.ZoneID)) {
                await vm.setCreateZoneByString(qrCode.ZoneID);
            }
            else if (vm.newUnit.CreationZone == null && !String.IsNullOrWhiteSpace(vm.newUnit.gsDefaultZone)) {
                // The default zone applies only when no creation zone is set, so an earlier choice
                // is kept.
                await vm.setCreateZoneByString(vm.newUnit.gsDefaultZone);
            }

            validating = false;

            // Set only once every check has passed; each early return above leaves it untouched.
            vm.ContainerIDHasBeenValidated = true;
        }

        private async void WasteCodeChange(Object s, QRCodeData qrCode)
        {
            // A cleared selection clears the picker and changes nothing else.
            if (qrCode == null || qrCode.SelectedItem == null) {
                pWasteCode.SelectedItem = null;
                return;
            }

            if (!vm.newUnit.gbUnitAutoCreateFlag && !string.IsNullOrWhiteSpace(qrCode.UnitID)) {
                // Note:
                // The picker has no entry box. Therefore, there is no need to check for Unit scan event.
                validateStorageUnit(s, qrCode);
                return;
            }

            // We already have the 'HZ_Waste_Master' model object.
            // The 'qrCode.WasteCode', is simply the 'HZ_Waste' column of 'HZ_Waste_Master' table, after stripping any prefix / suffix.
            var wm = (HZP_Waste_Master)qrCode.SelectedItem;

            if (vm.StorageUnitObject != null && !string.IsNullOrWhiteSpace(vm.StorageUnitObject.HZ_LastWaste) && vm.StorageUnitObject.HZ_LastWaste != wm.HZ_Waste) {

                // This block should not be required. When 'WasteCodeChange' event fires, when 'pWasteCode.SelectedItem = qrCode.SelectedItem' is
                // executed below, the 'vm.validateUnit()' code, in both iOS and Android emulator, kick in and fires, which:
                //  a) blanks the Container, and,
                //  b) sets 'StorageUnitObject' property to null.
                await DisplayAlert("", Localize.GetString("Unit_Last_Waste_and_scanned_waste_do_not_match"), Localize.GetString("Ok"));

                return;
            }

            // If the 'vm.WasteCode' is not already set to 'wm', then the event handler will fire
            // and execute it's own code logic. 
            pWasteCode.SelectedItem = wm;

            // vm.WasteCode is read after the assignment above. It fills the unit type only when
            // none is set, and the UOM only for quantified units.
            if (vm.WasteCode != null) {
                if (vm.newUnit.storageUnitType == null && vm.WasteCode.HZ_UnitType != null) {
                    await vm.setStorageUnitTypeByString(vm.WasteCode.HZ_UnitType);
                }
                if (vm.newUnit.gbTreatAsQuantified) {
                    await vm.setUomTypeByString(vm.WasteCode.HZ_UOM);
                }
            }

            // A zone on the waste label also sets the creation zone.
            if (!string.IsNullOrWhiteSpace(qrCode.ZoneID)) {
                await vm.setCreateZoneByString(qrCode.ZoneID);
            }
        }

        private async void UnitZoneChange(Object s, QRCodeData qrCode)
        {
            try
            {
                // A cleared selection clears the zone picker and stops there.
                if (qrCode == null || qrCode.SelectedItem == null) {
                    pZones.SelectedItem = null;
                    return;
                }

                if (!vm.newUnit.gbUnitAutoCreateFlag && !string.IsNullOrWhiteSpace(qrCode.UnitID)) {
                    // Note:
                    // The picker has no entry box. Therefore, there is no need to check for Unit scan event.
                    validateStorageUnit(s, qrCode);
                    return;
                }

                // The Zone in this instance, is created within 'UnitZoneConverter'.
                pZones.SelectedItem = (HZP_Zone)qrCode.SelectedItem;

                // Do not get disturbed by above comment. 'WasteFilterChange' event fires within 'getDefaultWasteCodes',
                // which has delegate ('self') that will read WasteCode Barcode both before and after 'await', and decide
                // by itself, whether or not to set 'vm.WasteCode'.
                //
                // The 'vm.CreationZone' is set within 'UnitZoneConverter'. 
                if (btnGroup.SelectedIndex == 1) {
                    // Index 1 is the zone filter in BtnOptions, and only then is true passed.
                    // HZ_Zone is read from vm.CreationZone, so a null zone would throw and be
                    // reported by the catch below.
                    await vm.getDefaultWasteCodes(vm.CreationZone.HZ_Zone, true);
                }
                else {
                    await vm.getDefaultWasteCodes(vm.CreationZone.HZ_Zone);
                }

                // A waste code on the zone label is applied after the default waste list for the
                // zone has been loaded.
                if (vm.newUnit.gbLabelASpecificWaste && !string.IsNullOrWhiteSpace(qrCode.WasteCode)) {
                    await vm.setWasteCodeByString(qrCode.WasteCode);
                }
            }
            catch (Exception ex)
            {
                // Any failure in this handler is shown as an alert on the app's main page.
                await Application.Current.MainPage.DisplayAlert("", "Exception within [NewUnitBasicPage - UnitZoneChange()]. Ex = " + ex.Message, Localize.GetString("OK"));
            }
        }

        private void textChanged_NumberOfContainersToAutogen(object sender, EventArgs e)
        {
            // On entry control
            var entry = (Entry)sender;
            // Empty or non-numeric text parses to 0 and becomes 1, and for example 150 becomes 99.
            // Rewriting Text fires this handler again, but the new value is in range, so it stops
            // there.
            int i = 0;

            int.TryParse(entry.Text, out i);

            if (i < 1) {
                entry.Text = "1";
            }
            else if (i > 99) {
                entry.Text = "99";
            }
        }

        /// <summary>
        /// Applies the applet settings from vm.newUnit to the page, so vm must already exist.
        /// Lookup failures for the zone or unit type are reported as alerts and do not stop the
        /// remaining steps.
        /// </summary>
        async void ValidateTheParameters() {
            var zone = Globals.user.HZ_Zone;
            if (!vm.newUnit.gbAllowSelectZone) {
                zoneGroup.IsVisible = false;
            }

            zone = Globals.user.HZ_Zone;
            // The default zone replaces the user's zone unless it is empty or the literal PROMPT.
            // With PROMPT, the user's own zone is looked up instead.
            if (vm.newUnit.gsDefaultZone != null && vm.newUnit.gsDefaultZone != "" && vm.newUnit.gsDefaultZone != "PROMPT") {
                zone = vm.newUnit.gsDefaultZone;
            }

            bool result = await vm.setCreateZoneByString(zone);

            if (!result) {
                await DisplayAlert("", Localize.GetString("Zone_does_not_exist.", ""), Localize.GetString("Ok"));
            }

            if (!vm.newUnit.gbLabelASpecificWaste) {
                wasteGroup.IsVisible = false;
            }

            if (vm.newUnit.gbShowWasteCodeB4Desc) {
                pWasteCode.DisplayStyle = DisplayType.WasteCode;
            }

            stackNumberOfContainersToAutogen.IsVisible = (vm.newUnit.gbUnitAutoCreateFlag && vm.newUnit.PARAM_PromptNumberOfUnitsWhenAutoGen);
            vm.newUnit.NumberOfContainersToAutogen = 1;

            if (vm.newUnit.gbUnitAutoCreateFlag) {
                ebStorageUnit.Text = Localize.GetString("Auto_Generated", "");
                ebStorageUnit.IsEnabled = false;
            }

            if (vm.newUnit.gsUnitType != null && vm.newUnit.gsUnitType != "") {
                bool success = await vm.setStorageUnitTypeByString(vm.newUnit.gsUnitType);

                if (!success)
                {
                    await DisplayAlert("", Localize.GetString("Storage_Unit_Type_does_not_exist", ""), Localize.GetString("Ok"));
                }
            }

            // For units that are not quantified, the UOM field is disabled and fixed to %AGE.
            if (vm.newUnit.gbTreatAsQuantified) {
                vm.UOMEnabled = true;
            }
            else {
                vm.UOMEnabled = false;
                await vm.setUomTypeByString("%AGE");
            }
        }
    }
}
