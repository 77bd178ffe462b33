/*
 * Shows the content tab, which lists the grouped storage units of the shared OverpackViewModel.
 * Tapping a group header collapses or expands that group by moving its items to and from a
 * parallel copy collection. Scanning a code adds a unit, and each row's button removes the unit
 * held in its CommandParameter.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Input;
using HazMat.Clients.Portable;
using HazMat.Clients.UI.Helpers;
using HazMat.DataObjects;
using MvvmHelpers;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;
using EntryWithScan = HazMat.Clients.UI.EntryWithScan;

namespace HazMat.Clients.UI.Pages.HazMat
{
	public partial class OverpackContentPage : ContentPage
	{
		// MARK: View Model
		OverpackViewModel vm;
		OverpackViewModel ViewModel => vm ?? (vm = BindingContext as OverpackViewModel);
		public ICommand SelectedChange { get; set; }
		public ICommand GroupChange { get; set; }
		static bool CollapsedState = false;
		private Storage_Xref_Waste lastChanged;
		static int unitsChanging = 0;
		private List<String> BtnOptions;
		private String Last;

		// MARK: Constructor
		public OverpackContentPage()
		{
			// Localized captions for the three options, in the order Batch, Unit, Zone.
			BtnOptions = new List<String> { Localize.GetString("Batch"), Localize.GetString("Unit"), Localize.GetString("Zone") };
			Last = "";

            InitializeComponent();

			// Sets the tab's icon
			Icon = Device.OnPlatform("list.png", "", "");

			// Adding padding
			Padding = new Thickness(Device.OnPlatform(10, 10, 0), 20, Device.OnPlatform(10, 10, 0), 5);

			mainLayout.HeightRequest = App.ScreenHeight - Device.OnPlatform(200, 200, 0);
		}

		public OverpackContentPage(ref OverpackViewModel vm) : this()
		{
			this.vm = vm;
			BindingContext = vm;
        }

		protected override void OnAppearing()
		{
			base.OnAppearing();
		}

		public void OnResume()
		{
		}

		void groupVisibilityChange(object s, EventArgs e)
		{
			vm.IsBusy = true;
			// The header layout's first child is a grid, and that grid's second child is the label
			// holding the group key. The lookups below index [0], so they need a group with that
			// key in both StorageUnitsGrouped and StorageUnitsGroupedCopy.
			Grid grid = (Grid)((StackLayout)s).Children[0];
			Label groupLabel = (Label)grid.Children[1];
			var group = vm.StorageUnitsGrouped.Where(g => g.Key == groupLabel.Text).ToList();

            // To collapse, the visible items are copied into the matching copy group and then
            // removed. For example, "Zone A" with 3 items ends with 0 visible and 3 in the copy,
            // and the next tap restores the 3 from the copy.
            if (group[0].Count != 0)
			{
				group[0].StateIcon = "collapsedicon.png";
				var group1 = vm.StorageUnitsGroupedCopy.Where(g => g.Key == groupLabel.Text).ToList();
				group1[0].Clear();
				group1[0].AddRange(group[0]);
				group[0].Clear();
			}
			else if (group[0].Count() == 0)
			{
				group[0].StateIcon = "expandedicon.png";
				foreach (var item in vm.StorageUnitsGroupedCopy.Where(g => g.Key == groupLabel.Text).ToList()[0])
				{
					group[0].Add(item);
				}
			}
			vm.IsBusy = false;
		}

		void esAddUnit_Completed(object sender, global::HazMat.DataObjects.HelperObjects.QRCodeData qrCode)
        {
            // Follows the same scan filtering and normalisation as the basic tab.
            if (!String.IsNullOrWhiteSpace(qrCode.ErrorMessage) || String.IsNullOrWhiteSpace(qrCode.OriginalInputValue))
            {
                return;
            }
            string aString = qrCode.OriginalInputValue;
            if (!String.IsNullOrWhiteSpace(qrCode.UnitID))
            {
                aString = qrCode.UnitID;
            }
            aString = aString.Trim().ToUpper();
            if (aString == Last)
            {
                return;
            }
            esAddUnit.Text = aString;
            Last = aString;
            vm.AddStorageUnitCommand.Execute(aString);
            // The entry is cleared after the add, but Last keeps the value, so an immediate rescan
            // of the same code is still ignored.
            esAddUnit.Text = "";
        }

		void Button_Clicked(object sender, System.EventArgs e)
		{
			Button aButton = (Button)sender;
            vm.RemoveStorageUnitCommand.Execute(aButton.CommandParameter);
		}
	}
}
