/*
 * Sets up the source view of a split: the parameterless constructor sets an iOS-only icon and
 * padding and sizes the layout to the screen height, less 200 on iOS and Android. The ref
 * constructor binds the given SplitViewModel.
 */
using Xamarin.Forms;
using Xamarin.Forms.Xaml;
using HazMat.Clients.Portable;

namespace HazMat.Clients.UI.Pages.HazMat
{
    public partial class SplitSourceContentPage : ContentPage
    {
        private SplitViewModel vm;

        public SplitSourceContentPage()
        {
            InitializeComponent();
            Icon = (FileImageSource)Device.OnPlatform("list.png", "", "");
            Padding = new Thickness(Device.OnPlatform(10, 10, 0), 20, Device.OnPlatform(10, 10, 0), 5);
            mainLayout.HeightRequest = App.ScreenHeight - Device.OnPlatform(200, 200, 0);
        }

        public SplitSourceContentPage(ref SplitViewModel vm) : this()
        {
            this.vm = vm;
            this.BindingContext = vm;
            ValidateTheParameters();
        }

        protected override void OnAppearing()
        {
            base.OnAppearing();
        }

        public void OnResume()
        {

        }

        /// <summary>
        /// Only reads gbAutoGenStorageUnit, so it requires vm and vm.splitWaste to be non-null when
        /// the page is built.
        /// </summary>
        private void ValidateTheParameters()
        {
            _ = vm.splitWaste.gbAutoGenStorageUnit;
        }
    }
}
