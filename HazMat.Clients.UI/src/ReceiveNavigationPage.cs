/*
 * Wraps the receive workflow in tabs that share one ReceiveViewModel. The basic tab is always
 * present; a printing tab is added on non-iOS platforms when the parameters require labels. The
 * page's Done button submits the receive, reports each result message, and prints labels with a
 * retry prompt when a printer and a positive label count are set. It then syncs, clears the
 * storage unit and switches back to the basic tab. On Android it sets the keyboard to resize on
 * appear and pan on disappear, and it loads reasons when none are held yet.
 */
using System;
using System.Threading.Tasks;
using System.Collections.Generic;
using Xamarin;
using Xamarin.Forms;
using Xamarin.Forms.PlatformConfiguration;
using Xamarin.Forms.PlatformConfiguration.AndroidSpecific;
using ZXing.Net.Mobile.Forms;
using HazMat.Clients.Portable;
using HazMat.DataObjects;
using HazMat.DataObjects.HelperObjects;
using MvvmHelpers;

namespace HazMat.Clients.UI.Pages.HazMat
{
    class ReceiveNavigationPage : Xamarin.Forms.TabbedPage
    {
        ReceiveViewModel vm;


        public ReceiveNavigationPage()
        {
            var ToolBtn = new ToolbarItem();
          
            ToolBtn.Text = Localize.GetString("LABEL_Done");
            ToolBtn.Command = new Command(() =>
            {
                performTransaction();
            });
            ToolBtn.Icon = Device.OnPlatform("", "", "receive.png");
            ToolbarItems.Add(ToolBtn);
        }
        public ReceiveNavigationPage(string displayName, List<HZP_MobileMenusAppletDetails> appParams) : this()
        {
            Title = displayName;



            vm = new ReceiveViewModel(Navigation,appParams);
            // Starts at zero labels, so printing after a receive happens only if the count is
            // later raised above zero.
            vm.receiveUnit.NumberOfUnitLabels = 0;
            // The basic tab gets this same view model and adds no toolbar button of its own, so
            // this page's Done button is the only submit.
            Children.Add(new ReceiveBasicPage(ref vm));

            // The printing tab is offered only off iOS and only when the parameters require a
            // non-zero number of labels.
            if (Device.RuntimePlatform != Device.iOS && vm.receiveUnit.giNoOfLabelsRequired != 0)
            {
                Children.Add(new ReceivePrintingPage(ref vm));
            }
        }
        protected override void OnAppearing()
        {
            base.OnAppearing();
            if (Device.RuntimePlatform == Device.Android)
            {
                Xamarin.Forms.Application.Current.On<Android>().UseWindowSoftInputModeAdjust(WindowSoftInputModeAdjust.Resize);                
            }
            UpdatePage();
        }

        protected override void OnDisappearing()
        {
            base.OnDisappearing();
            if (Device.RuntimePlatform == Device.Android)
            {
                Xamarin.Forms.Application.Current.On<Android>().UseWindowSoftInputModeAdjust(WindowSoftInputModeAdjust.Pan);
            }
        }

        void UpdatePage()
        {
            bool isOnline = false;
            // Loads reasons only while the list is empty, passing false to the load command.
            if ((vm?.Reasons?.Count ?? 0) == 0 || isOnline)
            {
                vm?.LoadAllCommand?.Execute(isOnline);
            }
        }

        private async void performTransaction()
        {
            // A second tap while busy is ignored.
            if (vm.IsBusy) { return; }
            vm.IsBusy = true;
            bool successful = false;
            var Results = new List<Msg_Action>(); 


            Results = await vm.PerformReceiveOperation();

            vm.IsBusy = false;

            string StorageUnit = "";
            string TrackingID = "";

            if (Results.Count > 0)
            {
                foreach (var msg in Results)
                {
                    
                    // The IDs from a Type 0 message are kept for label printing; a later success
                    // overwrites an earlier one.
                    if (msg.Type == 0)
                    {
                        StorageUnit = msg.UnitIDs;
                        TrackingID = msg.TrackingIDs;
                        successful = true;
                    }
                    
                    // After a success, this and any later messages carry the power-on reminder
                    // when printing is about to run.
                    if (successful && Device.RuntimePlatform != Device.iOS && vm.receiveUnit.StorageUnitPrinter != null && vm.receiveUnit.NumberOfUnitLabels > 0)
                    {
                        await DisplayAlert("", string.Format(msg.Message + "\n" + Localize.GetString("Now_going_to_print_labels_so_ensure_printer_is_powered_on")), Localize.GetString("Ok"));
                    }
                    else
                    {
                        await DisplayAlert("", msg.Message, Localize.GetString("Ok"));
                    }
                    await Task.Delay(100);

                }
            }

            if (successful)
            {
                if(Device.RuntimePlatform != Device.iOS)
                {
                    
                        if (vm.receiveUnit.StorageUnitPrinter != null && vm.receiveUnit.NumberOfUnitLabels > 0)
                        {
                            bool PrintSuccess = true;

                            // Loops while the user answers Yes to a retry; a Type 0 print result
                            // ends the loop without asking. Example: error, Yes, error, No gives
                            // two attempts and then stops.
                            do
                            {
                                var PrintResult = await vm.PrintLabels(StorageUnit, TrackingID);

                                if (PrintResult.Type == 0)
                                {
                                    PrintSuccess = false;
                                }
                                else
                                {
                                    PrintSuccess = await DisplayAlert("", PrintResult.Message + " " + Localize.GetString("Retry"), Localize.GetString("Yes"), Localize.GetString("No"));
                                }

                                await Task.Delay(100);
                            } while (PrintSuccess);


                            vm.SyncCreated();
                            vm.StorageUnit = null;
                            vm.StorageUnitObject = null;
                            // Returns to the basic tab so the next receive starts from the first
                            // screen.
                            CurrentPage = Children[0];
                        }
                        else
                        {               
                            vm.SyncCreated();
                            vm.StorageUnit = null;
                            vm.StorageUnitObject = null;
                            CurrentPage = Children[0];
                        }
                    
                    
                }
                else
                {
                    // On iOS no labels are printed; it only syncs, clears the unit and returns to
                    // the basic tab.
                    vm.SyncCreated();
                    vm.StorageUnit = null;
                    vm.StorageUnitObject = null;
                    CurrentPage = Children[0];
                }
              
            }
        }
    }
}
