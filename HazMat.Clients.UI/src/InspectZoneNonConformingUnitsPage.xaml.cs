/*
 * Shows the non-conforming units of the zone being inspected and sends the user on to per-unit
 * inspection details. The page binds to an InspectZoneViewModel handed in by reference and stamps
 * it with the current week number. Each time the page appears or resumes, it either loads
 * everything, when there are no zones yet, or re-sorts the units. Add and edit first ask the view
 * model to register the unit and read its string result as a go-ahead, a question or an error.
 * They then push an InspectionDetailNavigationPage for the matching inspection record and waste
 * entry.
 */
using HazMat.Clients.Portable;
using HazMat.DataObjects;
using System;
using System.Globalization;
using System.Linq;
using System.Windows.Input;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace HazMat.Clients.UI.Pages.HazMat
{
    public partial class InspectZoneNonConformingUnitsPage : ContentPage
    {
        InspectZoneViewModel vm;
        bool processChange = true;
        public InspectZoneNonConformingUnitsPage()
        {
            InitializeComponent();

            // Device.OnPlatform takes its iOS, Android and Windows Phone values in that order, so
            // iOS and Android get 10 of side padding and lose 200 from the layout height, and only
            // iOS gets a tab icon.
            Padding = new Thickness(Device.OnPlatform<int>(10, 10, 0), 20, Device.OnPlatform<int>(10, 10, 0), 5);
            mainLayout.HeightRequest = App.ScreenHeight - Device.OnPlatform(200, 200, 0);
            Icon = Device.OnPlatform("cancel.png", "", "");

        }
        public InspectZoneNonConformingUnitsPage(ref InspectZoneViewModel vm) : this()
        {
            this.vm = vm;
            this.BindingContext = vm;


            CultureInfo ci = CultureInfo.CurrentCulture;
            // Weeks start on Monday, and week 1 is the first week with at least four days in the
            // year; days before it count toward the previous year's last week, so the value stays
            // within 1–53 and fits a short.
            vm.WeekOfYear = (short?)ci.Calendar.GetWeekOfYear(DateTime.Now, CalendarWeekRule.FirstFourDayWeek, DayOfWeek.Monday);

            Localize.GetString("Zones_Not_Inspected_Week_X");


            ValidateTheParameters();
        }

        private void ValidateTheParameters()
        {
        }
        protected override void OnAppearing()
        {
            base.OnAppearing();

            UpdatePage();
        }

        void UpdatePage()
        {
            // With a null vm or a null Zones the comparison yields null rather than true, so a
            // missing Zones list takes the sort branch, and a null vm runs neither command.
            if (vm?.Zones?.Count == 0)
            {
                vm?.LoadAllCommand?.Execute(false);
            }
            else
            {
                vm?.SortUnitsCommand?.Execute(false);
            }

        }
        public void OnResume()
        {
            UpdatePage();
        }


        async void btnAddUnit_Clicked(object sender, EventArgs e)
        {
            if (vm.Zone == null)
            {
                await DisplayAlert("", Localize.GetString("Please_Select_Zone"), Localize.GetString("Ok"));
                return;
            }

            var unitButton = (Button)sender;
            // The unit ID comes from the tapped button's CommandParameter; a null parameter would
            // throw here.
            var UnitID = unitButton.CommandParameter.ToString();


            var errorResult = await vm.AddNonComplientUnit(UnitID.Trim(), false);

            // "" and "~" both go straight to navigation. Text containing "#" is a yes/no question
            // shown without the "#" (for example "A#" shows "A"), and Yes repeats the call with
            // true before navigating. Any other text is an error shown with OK, and the handler
            // stops.
            if (errorResult != "" && errorResult != "~")
            {
                if (errorResult.Contains("#"))
                {
                    if (await DisplayAlert("", errorResult.Replace("#", ""), Localize.GetString("Yes"), Localize.GetString("No")) == true)
                    {
                        await vm.AddNonComplientUnit(UnitID.Trim(), true);
                    }
                    else
                    {
                        return;
                    }
                }
                else
                {
                    await DisplayAlert("", errorResult, Localize.GetString("Ok"));
                    return;
                }
            }



            // Need to add the unit inspection record
            HZP_SELRIZA_Inspection_Results newRecord = vm.InspectedUnitsResults.Where(u => u.HZ_Unit.ToUpper().Trim() == UnitID.ToUpper().Trim()).FirstOrDefault();
            // The lookup upper-cases and trims both the stored unit and UnitID. If nothing
            // matches, null is passed on to the detail
            // page.
            Storage_Xref_Waste Waste = vm.ZoneUnits.Where(u => u.HZ_Unit.ToUpper().Trim() == UnitID.ToUpper().Trim()).FirstOrDefault();

            await Navigation.PushAsync(new InspectionDetailNavigationPage(ref newRecord, ref Waste));

        }


        /// <summary>
        /// Each read builds a new Command. The parameter is cast to string, so a non-string binding
        /// throws, and the async handler is started without being awaited.
        /// </summary>
        public ICommand EditCommand
        {
            get
            {
                return new Command((p) =>
                {
                    btnEditUnit_ClickedAsync((string)p);
                });
            }
        }
        async void btnEditUnit_ClickedAsync(string UnitID)
        {

            if (vm.Zone == null)
            {
                await DisplayAlert("", Localize.GetString("Please_Select_Zone"), Localize.GetString("Ok"));
                return;
            }


            // This follows the same result handling as btnAddUnit_Clicked, but the unit ID comes
            // from the command parameter rather than from a button.
            var errorResult = await vm.AddNonComplientUnit(UnitID.Trim(), false);

            // As with the add button, an empty result and "~" both mean the unit was added.
            if (errorResult != "" && errorResult != "~")
            {
                if (errorResult.Contains("#"))
                {
                    if (await DisplayAlert("", errorResult.Replace("#", ""), Localize.GetString("Yes"), Localize.GetString("No")) == true)
                    {
                        await vm.AddNonComplientUnit(UnitID.Trim(), true);
                    }
                    else
                    {
                        return;
                    }
                }
                else
                {
                    await DisplayAlert("", errorResult, Localize.GetString("Ok"));
                    return;
                }
            }

            HZP_SELRIZA_Inspection_Results newRecord = vm.InspectedUnitsResults.Where(u => u.HZ_Unit.ToUpper().Trim() == UnitID.ToUpper().Trim()).FirstOrDefault();
            // Unlike the add path, the waste entry is looked up in NonConformingUnits instead of
            // ZoneUnits, and either lookup may yield null.
            Storage_Xref_Waste Waste = vm.NonConformingUnits.Where(u => u.HZ_Unit.ToUpper().Trim() == UnitID.ToUpper().Trim()).FirstOrDefault();

            await Navigation.PushAsync(new InspectionDetailNavigationPage(ref newRecord, ref Waste));

        }


        public ICommand RemoveCommand
        {
            get
            {
                return new Command((p) =>
                {
                    btnRemoveUnit_Clicked((string)p);
                });
            }
        }
        async void btnRemoveUnit_Clicked(string UnitID)
        {
            var deleteInspection = Localize.GetString("Are_You_Sure_You_Want_To_Delete_Inspection_On_Unit_X");

            // The localized text is used as a format string, with UnitID filling its first
            // placeholder; only a Yes answer goes on to the removal.
            if (await DisplayAlert("", String.Format(deleteInspection, UnitID), Localize.GetString("Yes"), Localize.GetString("No")) == false)
            {
                return;
            }

            // IsBusy stays true for as long as RemoveInspectionRecords is being awaited.
            this.vm.IsBusy = true;


            await vm.RemoveInspectionRecords(UnitID);

            this.vm.IsBusy = false;
        }

        public void OnMore(object sender, EventArgs e)
        {
            // The alert echoes the menu item's CommandParameter, and DisplayAlert is not awaited.
            var mi = (MenuItem)sender;
            DisplayAlert("More Context Action", mi.CommandParameter + " more context action", Localize.GetString("Ok"));
        }

        public void OnDelete(object sender, EventArgs e)
        {
            var mi = (MenuItem)sender;
            DisplayAlert("Delete Context Action", mi.CommandParameter + " delete context action", Localize.GetString("Ok"));
        }
    }
}
