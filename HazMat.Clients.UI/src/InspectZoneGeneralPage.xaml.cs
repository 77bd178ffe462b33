/*
 * The general tab of a zone inspection, where the user picks a zone and then enters, scans or taps
 * a unit ID before the matching InspectionDetailNavigationPage opens. The owning tabbed page
 * passes in the InspectZoneViewModel, which becomes the binding context and is shared with the
 * sibling tabs. Each unit handler asks AddNonComplientUnit for a message string and reads it the
 * same way. An empty string or "~" lets the flow continue, a '#' asks for confirmation, and any
 * other text stops it. A zone change can save or discard the open zone's inspection before the
 * units are reloaded.
 */
using HazMat.Clients.Portable;
using HazMat.DataObjects;
using HazMat.DataObjects.HelperObjects;
using System;
using System.Collections.Generic;
using System.Linq;


using Xamarin.Forms;
using ZXing.Net.Mobile.Forms;
using System.Globalization;

namespace HazMat.Clients.UI.Pages.HazMat
{
    public partial class InspectZoneGeneralPage : ContentPage
    {
        /// <summary>
        /// Assigned only by the ref constructor, so it stays null when the parameterless
        /// constructor is used alone.
        /// </summary>
        InspectZoneViewModel vm;
        List<string> btnGroupItems = new List<string>() { Localize.GetString("Conforming", Localize.CurrentCultureInfo), Localize.GetString("Non_Conforming", Localize.CurrentCultureInfo) };
        /// <summary>
        /// Labels for btnType, assigned in the ref constructor.
        /// </summary>
        List<string> BtnOptions = new List<string>() { Localize.GetString("Not_Started", Localize.CurrentCultureInfo), Localize.GetString("Not_Finished", Localize.CurrentCultureInfo) };
        bool processChange = true;
        public InspectZoneGeneralPage()
        {
            InitializeComponent();
            // Device.OnPlatform takes the iOS, Android and Windows Phone values in that order, so
            // the side padding is 10 on iOS and Android and 0 on the third platform. Top padding
            // is 20 and bottom padding is 5.
            Padding = new Thickness(Device.OnPlatform(10, 10, 0), 20, Device.OnPlatform(10, 10, 0), 5);
            // Leaves 200 units for chrome on iOS and Android. For example, a screen height of 800
            // gives a layout of 600.
            mainLayout.HeightRequest = App.ScreenHeight - Device.OnPlatform(200, 200, 0);
            Icon = Device.OnPlatform("home.png", "", "");
            pZones.Focus();
        }
        /// <summary>
        /// Chains to the parameterless constructor so that InitializeComponent has created the
        /// controls before they are used here.
        /// </summary>
        public InspectZoneGeneralPage( ref InspectZoneViewModel vm) : this()
        {
			this.vm = vm;

            BindingContext = vm;
            var ci = System.Globalization.CultureInfo.CurrentCulture;
            // Week numbering uses Monday as the first day, and week 1 is the first week with at
            // least four days in the new year. The result is between 1 and 53, so the cast to
            // short is lossless.
            vm.WeekOfYear = (short)ci.Calendar.GetWeekOfYear(DateTime.Now, CalendarWeekRule.FirstFourDayWeek, DayOfWeek.Monday);
            string str = Localize.GetString("Zones_Not_Inspected_Week_X", Localize.CurrentCultureInfo);
            // The localized text's {0} placeholder receives the week number.
            lblZoneInspect.Text = string.Format(str, vm.WeekOfYear);
            btnType.Items = BtnOptions;
            ValidateTheParameters();
        }
        void ValidateTheParameters()
        {
        }


        protected override void OnAppearing()
        {
            base.OnAppearing();
            UpdatePage();
        }
        void UpdatePage()
        {
            // A full load runs only when no zones are loaded yet. Otherwise the existing units are
            // just re-sorted, which keeps the current zone selection.
            if ((vm?.Zones?.Count ?? 0) == 0)
            {
                vm?.LoadAllCommand?.Execute(false);
            } else
            {
                vm?.SortUnitsCommand?.Execute(false);
            }

        }
        /// <summary>
        /// Runs the same refresh as OnAppearing.
        /// </summary>
        public void OnResume()
        {
            UpdatePage();
        }
        /// <summary>
        /// The button's CommandParameter carries the unit ID. A unit that passes the checks is
        /// looked up in ZoneUnits.
        /// </summary>
        private async void btnAddUnit_Clicked(object sender, EventArgs e)
        {
            if (vm.Zone == null)
            {
                await DisplayAlert("", Localize.GetString("Please_Select_Zone", Localize.CurrentCultureInfo), Localize.GetString("Ok", Localize.CurrentCultureInfo));
                return;
            }
            Button btn = (Button)sender;
            string UnitID = btn.CommandParameter.ToString();
            // The returned message encodes the outcome. An empty message or "~" means proceed, a message
            // containing '#' asks for Yes/No confirmation with the '#' removed, and any other text
            // is an error that stops the flow.
            string msg = await vm.AddNonComplientUnit(UnitID.Trim(), false);

            if (msg != "" && msg != "~")
            {
                if (msg.Contains("#"))
                {
                    var respone = await DisplayAlert("", msg.Replace("#", ""), Localize.GetString("Yes", Localize.CurrentCultureInfo), Localize.GetString("No", Localize.CurrentCultureInfo));
                    // Yes repeats the call with the confirmation flag set. Its returned message is
                    // ignored and the flow goes on to open the unit.
                    if (respone)
                        await vm.AddNonComplientUnit(UnitID.Trim(), true);
                    else
                    {
                        eUnitID.Text = "";
                        return;
                    }
                }

                else
                {
                    await DisplayAlert("", msg, Localize.GetString("Ok", Localize.CurrentCultureInfo)); eUnitID.Text = ""; return;
                }
            }
            // Matching trims and upper-cases both the stored ID and UnitID. Either lookup may
            // still yield null.
            HZP_SELRIZA_Inspection_Results newRecord = vm.InspectedUnitsResults.Where(u => u.HZ_Unit.ToUpper().Trim() == UnitID.Trim().ToUpper()).FirstOrDefault();
            Storage_Xref_Waste unit = vm.ZoneUnits.Where(u => u.HZ_Unit.ToUpper().Trim() == UnitID.Trim().ToUpper()).FirstOrDefault();

            // The records go to the detail page by ref, so the detail page works on the same
            // objects rather than on new lookups.
            await Navigation.PushAsync(new InspectionDetailNavigationPage(ref newRecord, ref unit));
        }

        /// <summary>
        /// Follows the same flow as btnAddUnit_Clicked, except that the unit is taken from
        /// NonConformingUnits instead of ZoneUnits.
        /// </summary>
        async void btnEditUnit_Clicked(object sender, EventArgs e)
        {
            if (vm.Zone == null)
            {
                await DisplayAlert("", Localize.GetString("Please_Select_Zone", Localize.CurrentCultureInfo), Localize.GetString("Ok", Localize.CurrentCultureInfo));
                return;
            }
            Button btn = (Button)sender;
            string UnitID = btn.CommandParameter.ToString();
            string msg = await vm.AddNonComplientUnit(UnitID.Trim(), false);
            if (msg != "" && msg != "~")
            {

                if (msg.Contains("#"))
                {
                    var respone = await DisplayAlert("", msg.Replace("#", ""), Localize.GetString("Yes", Localize.CurrentCultureInfo), Localize.GetString("No", Localize.CurrentCultureInfo));
                    if (respone)
                        await vm.AddNonComplientUnit(UnitID.Trim(), true);
                    else
                    {
                        eUnitID.Text = "";
                        return;
                    }
                }

                else { await DisplayAlert("", msg, Localize.GetString("Ok", Localize.CurrentCultureInfo)); eUnitID.Text = ""; return; }
            }
            HZP_SELRIZA_Inspection_Results newRecord = vm.InspectedUnitsResults.Where(u => u.HZ_Unit.ToUpper().Trim() == UnitID.Trim().ToUpper()).FirstOrDefault();
            Storage_Xref_Waste unit = vm.NonConformingUnits.Where(u => u.HZ_Unit.ToUpper().Trim() == UnitID.Trim().ToUpper()).FirstOrDefault();
            await Navigation.PushAsync(new InspectionDetailNavigationPage(ref newRecord, ref unit));
        }

        /// <summary>
        /// Handles a typed or scanned unit. The input is ignored when the scan reports an error or
        /// the raw value is blank.
        /// </summary>
        private async void eUnitID_Completed(object sender, QRCodeData qrCode)
        {
            if (!string.IsNullOrWhiteSpace(qrCode.ErrorMessage) || string.IsNullOrWhiteSpace(qrCode.OriginalInputValue)) return;

            string val = qrCode.OriginalInputValue;
            // A decoded UnitID takes precedence over the raw scanned text.
            if (!string.IsNullOrWhiteSpace(qrCode.UnitID))
                val = qrCode.UnitID;

            // Normalization turns " ab12 " into "AB12". Because of this, the later lookups compare
            // against eUnitID.Text without trimming or upper-casing it again.
            val = val.Trim().ToUpper();
            eUnitID.Text = val;
            if (vm.Zone == null)
            {
                await DisplayAlert("", Localize.GetString("Please_Select_Zone", Localize.CurrentCultureInfo), Localize.GetString("Ok", Localize.CurrentCultureInfo));
                return;
            }



            // Set when the message is "~". It suppresses the "previously inspected" prompt for a
            // unit found in ZoneUnits.
            bool firstInspection = false;
            // UnitExists returns an empty string when the unit may continue. Any text is shown to
            // the user and ends the flow.
            var msg = await vm.UnitExists(eUnitID.Text);
            if (msg != "")
            {
                await DisplayAlert("", msg, Localize.GetString("Ok", Localize.CurrentCultureInfo));
                eUnitID.Text = "";
                return;
            }

            msg = await vm.AddNonComplientUnit(eUnitID.Text, false);

            // Unlike the button handlers, "~" is not filtered out here, so it can reach the branch
            // that marks a first inspection.
            if (msg != "")
            {

                if (msg.Contains("#"))
                {
                    var respone = await DisplayAlert("", msg.Replace("#", ""), Localize.GetString("Yes", Localize.CurrentCultureInfo), Localize.GetString("No", Localize.CurrentCultureInfo));
                    if (respone)
                        await vm.AddNonComplientUnit(eUnitID.Text, true);
                    else
                    {
                        eUnitID.Text = "";
                        return;
                    }
                }

                else if (msg == "~")
                {
                    firstInspection = true;
                }
                else { await DisplayAlert("", msg, Localize.GetString("Ok", Localize.CurrentCultureInfo)); eUnitID.Text = ""; return; }
            }

            // newRecord and unit may each be null when nothing matches.
            HZP_SELRIZA_Inspection_Results newRecord = vm.InspectedUnitsResults.Where(u => u.HZ_Unit.ToUpper().Trim() == eUnitID.Text).FirstOrDefault();
            Storage_Xref_Waste unit = vm.ZoneUnits.Where(u => u.HZ_Unit.ToUpper().Trim() == eUnitID.Text).FirstOrDefault();

            // A unit missing from ZoneUnits is treated as previously non-conforming. The prompt
            // shows the unit, the inspection date and the inspector from newRecord.
            if (unit == null)
            {
                var mesage = string.Format(Localize.GetString("This_Unit_was_previously_inspected_message_Non_Confirming", Localize.CurrentCultureInfo), newRecord.HZ_Unit.ToUpper(), newRecord.HZ_DateOfInspection, newRecord.HZ_InspectedBy);
                var respone = await DisplayAlert("", mesage, Localize.GetString("Yes", Localize.CurrentCultureInfo), Localize.GetString("No", Localize.CurrentCultureInfo));
                if (!respone)
                {
                    eUnitID.Text = "";
                    return;
                }
                // After confirmation the unit comes from NonConformingUnits instead, and it can
                // still be null if no entry matches.
                unit = vm.NonConformingUnits.Where(u => u.HZ_Unit.ToUpper().Trim() == eUnitID.Text).FirstOrDefault();
            }
            else if (unit != null && !firstInspection)
            {
                var mesage = string.Format(Localize.GetString("This_Unit_was_previously_inspected_message_Confirming", Localize.CurrentCultureInfo), newRecord.HZ_Unit.ToUpper(), newRecord.HZ_DateOfInspection, newRecord.HZ_InspectedBy);
                var respone = await DisplayAlert("", mesage, Localize.GetString("Yes", Localize.CurrentCultureInfo), Localize.GetString("No", Localize.CurrentCultureInfo));
                if (!respone)
                {
                    eUnitID.Text = "";
                    return;
                }
            }

            await Navigation.PushAsync(new InspectionDetailNavigationPage(ref newRecord, ref unit));
        }
        /// <summary>
        /// The zone picker reports its choice through QRCodeData.SelectedItem. Suppose zone A is
        /// open and B is picked. The user then chooses Complete, which saves A, or Discard, which
        /// deletes A's results, and in both cases B is loaded. Cancel puts A back in the picker and
        /// loads nothing.
        /// </summary>
        private async void pZones_SelectedIndexChange(object sender, QRCodeData qrCode)
        {
            if (qrCode == null)
            {
                pZones.SelectedItem = null;
                return;
            }
            if (qrCode.SelectedItem == null)
            {
                pZones.SelectedItem = null;
                // Clearing the picker while no zone is active requires no further work.
                if (vm.Zone == null) return;
            }
            if (qrCode.SelectedItem!=null)
            {
                pZones.SelectedItem = (HZP_Zone)qrCode.SelectedItem;
                // Re-selecting the active zone changes nothing, so no prompt is shown.
                if (vm.Zone != null && (HZP_Zone)qrCode.SelectedItem == vm.Zone) return;
            }
           
            if (vm.Zone != null)
            {
                string str = Localize.GetString("You_have_Started_Inspecting_Zone_X_Would_you_like_to_complete_Inspection", Localize.CurrentCultureInfo);
                string response = await DisplayActionSheet(string.Format(str, vm.Zone.HZ_Description), Localize.GetString("Cancel", Localize.CurrentCultureInfo), null, new string[] { Localize.GetString("Complete", Localize.CurrentCultureInfo), Localize.GetString("Discard", Localize.CurrentCultureInfo) });

                // Responses are compared against localized strings, so the button labels and these
                // lookups must use the same keys. A dismissal returning null is treated as cancel.
                if (response == Localize.GetString("Complete", Localize.CurrentCultureInfo))
                    await vm.SaveInspection();
                else if (response == Localize.GetString("Discard", Localize.CurrentCultureInfo))
                    await vm.DeleteInspectionResults();
                else if (response == null || response == Localize.GetString("Cancel", Localize.CurrentCultureInfo))
                {
                    // Restores the picker to the active zone so that the picker and vm.Zone stay
                    // in agreement.
                    pZones.SelectedItem = vm.Zone;
                    return;
                }
            }

            // A cleared selection sets vm.Zone to null, and the units are still reloaded for that
            // empty zone.
            if (qrCode.SelectedItem == null) 
                vm.Zone = null;
            else
                vm.Zone = (HZP_Zone)pZones.SelectedItem;

            await vm.ExecuteLoadAllUnitsForZoneAsync(false);
        }

        /// <summary>
        /// Shows an alert that echoes the menu item's CommandParameter. The alert is not awaited,
        /// so the handler returns immediately.
        /// </summary>
        public void OnMore(object sender, EventArgs e)
        {
            var mi = ((MenuItem)sender);
            DisplayAlert("More Context Action", mi.CommandParameter + " more context action", Localize.GetString("Ok", Localize.CurrentCultureInfo));
        }

        public void OnDelete(object sender, EventArgs e)
        {
            var mi = ((MenuItem)sender);
            DisplayAlert("Delete Context Action", mi.CommandParameter + " delete context action", Localize.GetString("Ok", Localize.CurrentCultureInfo));
        }

        /// <summary>
        /// All three filter controls re-run LoadInspectionZoneStatus. The null checks let these
        /// handlers fire before a view model is set.
        /// </summary>
        void btnType_SelectedItemChange(object sender, EventArgs e)
        {
            vm?.LoadInspectionZoneStatus?.Execute(false);
        }

        void sMandatory_Toggled(object sender, ToggledEventArgs e)
        {
            vm?.LoadInspectionZoneStatus?.Execute(false);
        }

        void sInspectionZones_Toggled(object sender, ToggledEventArgs e)
        {
            vm?.LoadInspectionZoneStatus?.Execute(false);
        }
    }
}
