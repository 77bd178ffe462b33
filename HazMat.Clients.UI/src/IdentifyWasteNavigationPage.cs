/*
 * A two-tab container titled with the menu entry's display name, whose two child pages share one
 * IdentifyWasteViewModel built from the applet parameters passed in.
 */
using HazMat.Clients.Portable;
using HazMat.DataObjects;
using Syncfusion.SfComboBox.XForms;
using System.Collections.Generic;
using Xamarin.Forms;

namespace HazMat.Clients.UI.Pages.HazMat
{
    class IdentifyWasteNavigationPage : TabbedPage
    {
        IdentifyWasteViewModel vm;

        public IdentifyWasteNavigationPage()
        {

        }

        public IdentifyWasteNavigationPage(string displayName, List<HZP_MobileMenusAppletDetails> appParams) : this()
        {
            Title = displayName;
            // The view model gets this page's Navigation, and both children below receive this
            // same instance, so state set on one tab is seen on the other.
            vm = new IdentifyWasteViewModel(Navigation, appParams);
            Children.Add(new IdentifyWastePage(ref vm));
            Children.Add(new IdentifyWasteConentPage(ref vm));
            
        }

        protected override void OnAppearing()
        {
            base.OnAppearing();

            UpdatePage();
        }

        void UpdatePage()
        {

        }
    }
}
