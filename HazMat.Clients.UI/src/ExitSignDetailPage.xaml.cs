/*
 * Binds a detail page to an exit-sign view model and hides the initial-activity group unless the
 * sign's basic-mode flag is set.
 */
using HazMat.Clients.Portable;
using Xamarin.Forms;

namespace HazMat.Clients.UI.Pages.HazMat
{
	public partial class ExitSignDetailPage : ContentPage
	{
		ExitSignViewModel vm;
		
		ExitSignViewModel ViewModel =>
			vm ?? (vm = (BindingContext as ExitSignViewModel));
		
		public ExitSignDetailPage()
		{
			InitializeComponent();
		}

		public ExitSignDetailPage(ref ExitSignViewModel vm) : this()
		{
			this.vm = vm;
			this.BindingContext = vm;
			
			Padding = new Thickness(Device.OnPlatform(10, 10, 0), 20, Device.OnPlatform(10, 10, 0), 5);
			
			ValidateTheParameters();
		}
		
		void ValidateTheParameters()
		{
			// Runs from the constructor, so vm is the model passed in and must not be null here.
			if (!vm.exitSign.gbUSEBASICMODE)
			{
				this.groupInitialActivity.IsVisible = false;
			}				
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
		
	}
}
