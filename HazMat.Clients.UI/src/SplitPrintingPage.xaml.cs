/*
 * Lets the user pick a storage unit label printer and a number of unit labels for a split, through
 * the shared SplitViewModel passed in by reference. The label count stepper and entry stay
 * disabled until a printer is chosen from a QR code selection. After binding,
 * ValidateTheParameters copies the label count and printer defaults from vm.splitWaste. It is not
 * awaited, so the printer may be set after the constructor returns.
 */
using System;
using Xamarin.Forms;
using ZXing.Net.Mobile.Forms;
using HazMat.DataObjects;
using HazMat.Clients.Portable;
using HazMat.DataObjects.HelperObjects;


namespace HazMat.Clients.UI.Pages.HazMat
{
	public partial class SplitPrintingPage : ContentPage
	{
		SplitViewModel vm;
		public SplitPrintingPage()
		{
			
			InitializeComponent();
			Icon = (FileImageSource) Device.OnPlatform<string>("print.png", "", "");
			Padding = new Thickness(Device.OnPlatform<int>(10, 10, 0), 20, Device.OnPlatform<int>(10, 10, 0), 5);
		}
		public SplitPrintingPage(ref SplitViewModel vm)
			: this()
		{
			this.vm = vm;
			this.BindingContext = vm;

			// stepper and entry off until a printer is selected.
			eNumberOfUnitLabels.IsEnabled = false;
			sSUStepper.IsEnabled = false;
			ValidateTheParameters();
		}


		/// <summary>
		/// A null code or null selection clears the printer and locks the label controls. Otherwise
		/// the selected item is cast to HZP_Printers and both controls are unlocked.
		/// </summary>
		public void StorageUnitPrinterChange(object sender, QRCodeData qrCode)
		{
			if (qrCode == null || qrCode.SelectedItem == null)
			{
				pStorageUnitPrinter.SelectedItem = null;
				sSUStepper.IsEnabled = false;
				eNumberOfUnitLabels.IsEnabled = false;
			}
			else
			{
				pStorageUnitPrinter.SelectedItem = (HZP_Printers)qrCode.SelectedItem;
				sSUStepper.IsEnabled = true;
				eNumberOfUnitLabels.IsEnabled = true;
			}
		}

		private void OnTextChanged(object sender, EventArgs e)
		{
			var entry = (Entry)sender;
			int outInt = 0;
			// Unparsable text leaves outInt at 0, so only numeric input above 99 is clamped; for
			// example "150" becomes "99".
			int.TryParse(entry.Text, out outInt);

			if (outInt > 99)
			{
				entry.Text = "99";
			}
		}

		private async void ValidateTheParameters()
		{
			//set parameter NumberOfUnitLabels
			if (vm.splitWaste.giNumOfLabels != 0)
			{
				vm.NumberOfUnitLabels = vm.splitWaste.giNumOfLabels;
			}

			//set parameter Printer:
			if (vm.splitWaste.gsPrinter != null)
			{
				await vm.setPrinterByString(vm.splitWaste.gsPrinter);
			}
		}
	}
}
