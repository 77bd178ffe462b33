/*
 * Collects how much waste to split, either as a weight or volume or as a percentage estimate,
 * bound to the shared SplitViewModel. btnGroup index 0 means weight or volume and index 1 means
 * percent. WeightRecordChange shows or hides the UOM and tare groups and saves or restores the UOM
 * to match the index. Picking a scale forces index 0, hides the button group and enables
 * getWeight, which reads the scale and converts the reading into the selected UOM.
 */
using System;
using System.Collections.Generic;
using Xamarin.Forms;
using ZXing.Net.Mobile.Forms;
using HazMat.DataObjects;
using HazMat.Clients.Portable;
using HazMat.DataObjects.HelperObjects;


namespace HazMat.Clients.UI.Pages.HazMat
{
	public partial class SplitWeightPage : ContentPage
	{
		List<string> BtnOptions = new List<string>
		{Localize.GetString("Weight_Volume"), Localize.GetString("_Estimate")};

		SplitViewModel vm;
		public SplitWeightPage()
		{
			InitializeComponent();
			Icon = (FileImageSource) Device.OnPlatform<string>("weight.png", "", "");
			Padding = new Thickness(Device.OnPlatform<int>(5, 10, 0), 10, Device.OnPlatform<int>(5, 10, 0), 5);

		}

		public SplitWeightPage(ref SplitViewModel vm)
			: this()
		{
			this.vm = vm;
			BindingContext = vm;
			bgetWeight.IsEnabled = false;
			// On iOS the scale group is hidden, so weighing on a scale is offered only on other
			// platforms.
			if (Device.RuntimePlatform == Device.iOS)
			{
				scalesGroup.IsVisible = false;
			}

			ValidateTheParameters();
			btnGroup.Items = BtnOptions;
		}

		protected override void OnAppearing()
		{
			base.OnAppearing();
			// Passing nulls brings the UOM and tare groups in line with the current button index
			// each time the page appears.
			WeightRecordChange(null, null);
		}

		private async void getWeight(object s, EventArgs e)
		{
			if (vm.SelectedScale == null) return;
			vm.IsBusy = true;
			Msg_Action msg =  await DependencyService.Get<IWeigh>().Weigh(vm.SelectedScale);
			// Type 0 counts as a reading: UnitIDs holds the weight text, which is parsed with
			// invariant culture and converted from the scale's UOM to the selected UOM. Any other
			// type is shown as an alert.
			if (msg.Type == 0)
			{
				lblScaleWeight.Text = msg.UnitIDs + vm.SelectedScale.HZ_UOM;
				vm.WasteQty = (Double) vm.ConvertUom(vm.SelectedScale.HZ_UOM, vm.UOM.HZ_UOM, Decimal.Parse(msg.UnitIDs, System.Globalization.CultureInfo.InvariantCulture));
			}
			else
			{
				await DisplayAlert("", msg.Message, Localize.GetString("Ok"));
			}
			vm.IsBusy = false;
		}

		private async void ScalesChange(object s, QRCodeData qrCode)
		{
			if (qrCode == null || qrCode.SelectedItem == null)
			{
				pScales.SelectedItem = null;
				btnGroup.IsVisible = true;
				bgetWeight.IsEnabled = false;
				lblScaleWeight.IsVisible = false;
				
			}
			else
			{
				pScales.SelectedItem = (HZP_Scales)qrCode.SelectedItem;
				var scale = (HZP_Scales)qrCode.SelectedItem;
				// A scale reading is a weight, so the index is set to 0 and WeightRecordChange
				// restores the UOM and tare groups before the buttons are hidden.
				btnGroup.SelectedIndex = 0;
				WeightRecordChange(null, null);
				btnGroup.IsVisible = false;
				bgetWeight.IsEnabled = true;
				lblScaleWeight.IsVisible = true;
	
				if (vm.UOM == null)
				{
					await vm.setUOMByString(scale.HZ_UOM);
				}


				if (scale.HZ_TareIncluded == "Y")
				{
					vm.IncTare = true;
				}
				else
				{
					vm.IncTare = false;
				}
			}
		}

		void WeightRecordChange(object s, EventArgs e)
		{
			// set UOM group not visible and change qty textt
			if (btnGroup.SelectedIndex != 0)
			{
				// The visibility checks make each branch act only on a real mode change, so
				// repeated calls never overwrite perviousUOM with the percent UOM.
				if (this.UOMGroup.IsVisible)
				{
					this.UOMGroup.IsVisible = false;
					this.TareGroup.IsVisible = false;
					
					vm.perviousUOM = vm.UOM;
					lblQtyText.Text = Localize.GetString("Percentage_to_Split");
					vm.setUOMPercent();
				}
			}
			else
			{
				if (!this.UOMGroup.IsVisible)
				{
					this.UOMGroup.IsVisible = true;
					this.TareGroup.IsVisible = true;

					vm.UOM = vm.perviousUOM;
					lblQtyText.Text = Localize.GetString("Weight_Volume_to_Split");
				}
			}
		}

		void UOMChange(object s, EventArgs e)
		{
			//if changed to %age auto switch button
			var selected = vm.UOM;
			if (selected != null && selected.HZ_UOM == "%age")
			{
				btnGroup.SelectedIndex = 1;
			}
		}

		void WeightChange(object s, EventArgs e)
		{
			var entry = (Entry)s;
			// Empty text becomes "0". In percent mode, values above 100 are clamped; for example
			// "150" becomes "100".
			if (entry.Text == null || entry.Text == "") entry.Text = "0";
			if (btnGroup.SelectedIndex == 1) //only if percent is being used
			{
				Double outInt = 0.0;
				Double.TryParse(entry.Text, out outInt);

				if (outInt > 100)
				{
					entry.Text = "100";
				}
			}
		}

		private async void ValidateTheParameters()
		{
			//set parameter split quantity:
			if (vm.splitWaste.gdSplitQty != 0)
			{
				vm.WasteQty = vm.splitWaste.gdSplitQty;
			}

			//set parameter UOM:
			if (vm.splitWaste.gsSplitUOM != null)
			{
				await vm.setUOMByString(vm.splitWaste.gsSplitUOM);
			}

			//start with button on prompt for exact weight if set
			if (vm.splitWaste.gbDefaultPromptExactQty || !vm.splitWaste.gbAllowPercentEstimate)
				vm.WeightTypeIndex = 0;	//weight/vol
			else
				vm.WeightTypeIndex = 1; //%

			// Without percent estimates the button group is hidden, which leaves weight or volume
			// as the only mode.
			if (!vm.splitWaste.gbAllowPercentEstimate)
			{
				btnGroup.IsVisible = false;
			}
		}
	}
}
