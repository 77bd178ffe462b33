/*
 * First tab of batch creation, bound to a CreateBatchViewModel that is either built here or shared
 * by reference from the tabbed parent. The batch-root entry takes focus when a MessagingCenter
 * message arrives from the app instance in Globals.App. The page resubscribes each time it appears
 * and unsubscribes when it disappears, so only a visible page reacts. On Android the soft keyboard
 * resizes the window while the page is shown and pans it after the page leaves.
 */
using HazMat.Clients.Portable;
using HazMat.DataObjects;
using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using Xamarin.Forms;
using Xamarin.Forms.PlatformConfiguration;
using Xamarin.Forms.PlatformConfiguration.AndroidSpecific;
using Xamarin.Forms.Xaml;

using HazMat.Utils.Helpers;

using System.Net.Http;
using System.Net.Http.Headers;
using HazMat.DataObjects.HelperObjects;
using Plugin.Geolocator;
using Plugin.Geolocator.Abstractions;
using Application = Xamarin.Forms.Application;

namespace HazMat.Clients.UI.Pages.HazMat
{
	[XamlCompilation(XamlCompilationOptions.Compile)]
	public partial class CreateBatchBasicPage : ContentPage
	{
		CreateBatchViewModel vm;
		/// <summary>
		/// When no model is stored, this falls back to casting BindingContext, and it yields null
		/// if the context is some other type.
		/// </summary>
		private CreateBatchViewModel ViewModel => vm ?? (vm = BindingContext as CreateBatchViewModel);
		bool validating = false;
		string msg = "";

		bool forceRefresh = false;


		public CreateBatchBasicPage()
		{
			InitializeComponent();
			BindingContext = vm = new CreateBatchViewModel(Navigation);
			Icon = Globals.OnPlatform<string>("home.png", "", "");
			Padding = new Thickness(Globals.OnPlatform<int>(10, 10, 0), 20, Globals.OnPlatform<int>(10, 10, 0), 5);
			mainLayout.HeightRequest = App.ScreenHeight - Globals.OnPlatform<int>(200, 200, 0);


            MessagingCenter.Subscribe<Application, int>(
                   this, "CreateBatch_SetFocus_BatchRoot", CreateBatch_SetFocus_BatchRoot, Globals.App);
        }

		/// <summary>
		/// this() first builds its own view model and subscription, and then the shared model
		/// passed in replaces that model.
		/// </summary>
		public CreateBatchBasicPage(ref CreateBatchViewModel vm) : this()
		{
			this.vm = vm;
			BindingContext = vm;

		}

        private void CreateBatch_SetFocus_BatchRoot(Application App, int index)
        {

            eBatchRoot.Focus();

        }
        public CreateBatchBasicPage(string displayName, List<HZP_MobileMenusAppletDetails> appParams) : this()
		{
			Title = displayName;
			BindingContext = vm = new CreateBatchViewModel(Navigation, appParams);
			ValidateTheParameters();
		}

		async void ValidateTheParameters()
		{


        }

		protected override async void OnAppearing()
		{
			base.OnAppearing();
			// Unsubscribing before subscribing keeps a single subscription, even though the
			// constructor has already subscribed once.
			MessagingCenter.Unsubscribe<Application, int>(this, "CreateBatch_SetFocus_BatchRoot");
			MessagingCenter.Subscribe<Application, int>(
				this, "CreateBatch_SetFocus_BatchRoot", CreateBatch_SetFocus_BatchRoot, Globals.App);
			if (Device.RuntimePlatform == "Android")
			{
				var current = Application.Current;
				current.On<Android>().UseWindowSoftInputModeAdjust(WindowSoftInputModeAdjust.Resize);
			}

			// Only when the root value is null, empty or whitespace does focus move to the root
			// entry, and only after a three-second wait.
			if (string.IsNullOrWhiteSpace(vm.BatchRootValue))
			{
				await Task.Delay(3000);
				eBatchRoot.Focus();
			}
        }
		protected override void OnDisappearing()
		{
			base.OnDisappearing();
			MessagingCenter.Unsubscribe<Application, int>(this, "CreateBatch_SetFocus_BatchRoot");
			if (Device.RuntimePlatform == "Android")
			{
				var current = Application.Current;
				current.On<Android>().UseWindowSoftInputModeAdjust(WindowSoftInputModeAdjust.Pan);
			}
		}

		private void changed_NoOfBatchesToCreate(object sender, EventArgs e)
		{
			var entry = (Xamarin.Forms.Entry)sender;
			int result = 1;
			// Empty or non-numeric text resets to 1, and values above 99 drop to 99, so "150"
			// becomes "99". Zero and negative numbers stay as typed.
			if (!int.TryParse(entry.Text, out result))
			{
				entry.Text = "1";
				return;
			}

			if (result > 99)
			{
				entry.Text = "99";
				return;
			}

		}

    }
}
