/*
 * A page for assigning a disposal route to the containers of a batch. The two-argument constructor
 * creates the view model, binds it, and adds a Done item that calls
 * assignDisposalRouteToContainersForBatch. It then fills the batch and route-header lists.
 */
using System.Collections.Generic;
using HazMat.Clients.Portable;
using Plugin.Geolocator;
using ZXing.Net.Mobile.Forms;
using HazMat.DataObjects;
using MvvmHelpers;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace HazMat.Clients.UI.Pages.HazMat
{
	public partial class AssignDisposalRouteByBatchBasicPage : ContentPage
	{
		AssignDisposalRouteByBatchViewModel vm = null;
		AssignDisposalRouteByBatchViewModel ViewModel
		{
			// Falls back to BindingContext when the page was built without the view-model
			// constructor.
			get { return vm ?? (vm = BindingContext as AssignDisposalRouteByBatchViewModel); }
		}

		public AssignDisposalRouteByBatchBasicPage()
		{
			InitializeComponent ();
			Icon = (FileImageSource)Device.OnPlatform("home.png", "", "");
			Padding = new Thickness(Device.OnPlatform(10, 10, 0), 20, Device.OnPlatform(10, 10, 0), 5);
		}

		public AssignDisposalRouteByBatchBasicPage (string displayName, List<HZP_MobileMenusAppletDetails> appParams) : this()
		{
			vm = new AssignDisposalRouteByBatchViewModel(Navigation, appParams);
			BindingContext = vm;
			// Runs after the chained constructor, so this padding replaces the one set there and
			// also gives the third platform a 10-unit side margin.
			Padding = new Thickness(Device.OnPlatform(10, 10, 10), 20, Device.OnPlatform(10, 10, 10), 5);

			this.Title = displayName;

			var toolbarItem = new ToolbarItem { Text = Localize.GetString("LABEL_Done"), Command = new Command(() =>
			{
				vm.assignDisposalRouteToContainersForBatch ();
			})};
			toolbarItem.Icon = (FileImageSource)Device.OnPlatform<string>("", "", "classify.png");
			ToolbarItems.Add(toolbarItem);

			vm.PopulateBatches ();
			vm.PopulateDisposalRouteHeaders ();
		}

		protected async override void OnAppearing ()
		{
			base.OnAppearing ();
		}
	}
}
