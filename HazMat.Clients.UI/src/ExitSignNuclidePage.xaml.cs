/*
 * Binds a nuclide page to an exit-sign view model and lets the user append blank nuclide entries
 * to its ItemNuclides collection.
 */
using System;

using HazMat.Clients.Portable;
using Xamarin.Forms;

namespace HazMat.Clients.UI.Pages.HazMat
{
	public partial class ExitSignNuclidePage : ContentPage
	{
		ExitSignViewModel vm;
		
		/// <summary>
		/// Falls back to the binding context cast to ExitSignViewModel when no model was passed in,
		/// caching it in vm.
		/// </summary>
		ExitSignViewModel ViewModel =>
			vm ?? (vm = (BindingContext as ExitSignViewModel));
		
		public ExitSignNuclidePage()
		{
			InitializeComponent();
		}

		public ExitSignNuclidePage(ref ExitSignViewModel vm) : this()
		{
			this.vm = vm;
			this.BindingContext = vm;
			
			// Device.OnPlatform takes iOS, Android and Windows Phone values, so side padding is 10
			// except 0 on Windows Phone.
			Padding = new Thickness(Device.OnPlatform(10, 10, 0), 20, Device.OnPlatform(10, 10, 0), 5);
			
			ValidateTheParameters();
		}
		
		void ValidateTheParameters()
		{
		}
		
		protected override void OnAppearing()
		{
			base.OnAppearing();
		}
		
		void UpdatePage()
		{
		}
		
		public void OnResume()
		{
			UpdatePage();
		}
		
		void btnAddNuclide_Clicked(object sender, System.EventArgs e)
		{
			ViewModel.ItemNuclides.Add(new DataObjects.ItemNuclide());
		}
	}
}
