/*
 * Handles the tap on a conforming unit's button. It first needs a zone to be selected, then passes
 * the unit through the view model's AddNonComplientUnit, which may ask a yes/no question first. It
 * then opens the inspection detail page for the unit's matching result and waste rows.
 */
using System;
using System.Linq;

using Xamarin.Forms;

using HazMat.Clients.Portable;
using HazMat.DataObjects;

namespace HazMat.Clients.UI.Pages.HazMat
{
	/// <summary>
	/// The zone's units not found non-conforming; a unit's button opens its inspection.
	/// </summary>
	public partial class InspectZoneConformingUnitsPage : ContentPage
	{
		InspectZoneViewModel vm;

		public InspectZoneConformingUnitsPage()
		{
			InitializeComponent();
		}

		public InspectZoneConformingUnitsPage(ref InspectZoneViewModel vm) : this()
		{
			this.vm = vm;
			BindingContext = vm;
		}

		async void btnInspectUnit_Clicked(object sender, EventArgs e)
		{
			if (vm.Zone == null)
			{
				await DisplayAlert("", Localize.GetString("Please_Select_Zone"), Localize.GetString("Ok"));
				return;
			}
			string unitID = ((Button)sender).CommandParameter.ToString().Trim();

			// As on the non-conforming tab: "" or "~" opens the inspection, "#" asks first.
			var errorResult = await vm.AddNonComplientUnit(unitID, false);
			if (errorResult != "" && errorResult != "~")
			{
				if (!errorResult.Contains("#"))
				{
					await DisplayAlert("", errorResult, Localize.GetString("Ok"));
					return;
				}
				if (!await DisplayAlert("", errorResult.Replace("#", ""), Localize.GetString("Yes"), Localize.GetString("No")))
					return;
				// Reached only after the user answers Yes. The second call passes true, and its
				// returned text is not checked.
				await vm.AddNonComplientUnit(unitID, true);
			}

			// Both sides are upper-cased and the stored unit is trimmed, so a stored " ab12 "
			// matches the button value "AB12". FirstOrDefault yields null when no row matches.
			HZP_SELRIZA_Inspection_Results record = vm.InspectedUnitsResults.Where(u => u.HZ_Unit.ToUpper().Trim() == unitID.ToUpper()).FirstOrDefault();
			Storage_Xref_Waste waste = vm.ZoneUnits.Where(u => u.HZ_Unit.ToUpper().Trim() == unitID.ToUpper()).FirstOrDefault();
			await Navigation.PushAsync(new InspectionDetailNavigationPage(ref record, ref waste));
		}
	}
}
