/*
 * Tabbed container for batch creation. It builds one CreateBatchViewModel and passes it by
 * reference to the basic tab and, except on iOS, to the printing tab, so both tabs edit the same
 * model. A Done toolbar item calls createBatches on that model.
 */
using HazMat.Clients.Portable;
using HazMat.DataObjects;
using HazMat.DataStore;
using HazMat.Utils.Helpers;
using System.Collections.Generic;
using Xamarin.Forms;
using Application = Xamarin.Forms.Application;


namespace HazMat.Clients.UI.Pages.HazMat
{
    class CreateBatchNavigationPage : TabbedPage
    {
        CreateBatchViewModel vm;
        string msg = "";


        public CreateBatchNavigationPage()
        {
            // This is set before the child pages are built because the basic tab's constructor
            // subscribes with Globals.App as the message source.
            Globals.App = (Application)App.current;
            this.Title = Localize.GetString("Create_Batch");


            ToolbarItem tb = new ToolbarItem
            {
               
                Text = Localize.GetString("LABEL_Done"),
              
                Command = new Command(() =>
                {
                    // The lambda reads the vm field when tapped, so it uses the model assigned
                    // further down.
                    vm.createBatches();
                })
            };
            tb.Icon = Globals.OnPlatform<string>("", "", "createAction.png");
            this.ToolbarItems.Add(tb);
            vm = new CreateBatchViewModel(this.Navigation);

            this.Children.Add(new CreateBatchBasicPage(ref vm));

            if (Device.RuntimePlatform != Device.iOS)
                this.Children.Add(new CreateBatchPrintingPage(ref vm));

        }

        public CreateBatchNavigationPage(string displayName, List<HZP_MobileMenusAppletDetails> appParams) : this()
        {
            Title = displayName;
            // The chained constructor has already created vm, so the flag lands on the model the
            // tabs share.
            this.vm.CalledFromMenu = true;
        }

    }
}
