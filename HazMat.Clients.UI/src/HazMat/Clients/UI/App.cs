using Xamarin.Forms;

using HazMat.Clients.Portable;
using HazMat.Clients.UI.Pages.HazMat;
using HazMat.Utils.Helpers;

namespace HazMat.Clients.UI
{
	/// <summary>
	/// The start: registers the stores, then opens the sign-in page in a NavigationPage.
	/// ScreenHeight is the display's height, which the platform head sets. Resources hold the
	/// styles that the pages name.
	/// </summary>
	public class App : Application
	{
		public static App current;
		public static int ScreenHeight;

		public App()
		{
			current = this;
			Globals.App = this;
			ViewModelBase.Init();
			Resources.Add("WhiteBtnSmall", new Style(typeof(Button)) { Setters = { new Setter { Property = Button.BackgroundColorProperty, Value = Color.White }, new Setter { Property = Button.FontSizeProperty, Value = 12.0 } } });
			Resources.Add("LabelWhite", new Style(typeof(Label)) { Setters = { new Setter { Property = Label.TextColorProperty, Value = Color.White } } });
			Resources.Add("Details", new Style(typeof(Label)) { Setters = { new Setter { Property = Label.FontSizeProperty, Value = 14.0 } } });
			MainPage = new NavigationPage(new HazMatLoginPage());
		}
	}
}
