/*
 * Lets the user scan or type container IDs, check each one, collect the accepted ones and assign
 * them to the selected batch when the Done toolbar item runs. The second constructor creates the
 * view model, binds it and loads the site's batch lists. Changed_ContainerID runs each entry
 * through a chain of checks with prompts and adds a container only if it passes them all.
 * indexChanged_Batch and the back button both confirm before pending containers are discarded. The
 * page and the view model share the pending container list and the selected batch.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;
using HazMat.Clients.Portable;
using HazMat.DataObjects;
using HazMat.DataObjects.HelperObjects;


namespace HazMat.Clients.UI.Pages.HazMat
{
    public partial class AddToBatchBasicPage : ContentPage
    {
        AddToBatchViewModel vm;
        /// <summary>
        /// Reads BindingContext as the view model on first access and caches it, so a later
        /// BindingContext change is not seen here.
        /// </summary>
        AddToBatchViewModel ViewModel { get { return vm ?? (vm = BindingContext as AddToBatchViewModel); } }

        /// <summary>
        /// Shared by every alert-building path and overwritten each time a message is built.
        /// </summary>
        string msg = "";

        /// <summary>
        /// Set while a container ID is being checked, so a second trigger during an awaited alert
        /// is ignored.
        /// </summary>
        bool validating = false;

        public AddToBatchBasicPage() : base()
        {
            InitializeComponent();

            this.Icon = Device.OnPlatform("home.png", "", ""); //only applicable to TabbedPage
            // Sides are 10 on iOS and Android and 0 on the third platform; the parameterised
            // constructor replaces this padding.
            this.Padding =
              new Thickness(Device.OnPlatform(10, 10, 0), 20, Device.OnPlatform(10, 10, 0), 5);
        }


        public AddToBatchBasicPage(String displayName, List<HZP_MobileMenusAppletDetails> appParams)
            : this()
        {
            // Assigned to the field directly, so ViewModel returns this instance rather than
            // casting BindingContext.
            vm = new AddToBatchViewModel(Navigation, appParams);

            BindingContext = vm;


            // All three platforms get the same Thickness, overriding the padding set by the base
            // constructor.
            this.Padding =
                Device.OnPlatform(new Thickness(10, 20, 10, 5), new Thickness(10, 20, 10, 5), new Thickness(10, 20, 10, 5));

            this.Title = displayName;

            //Main toolbar item - depends on mobile or desktop
            ToolbarItem mainToolbarItem = new ToolbarItem
            {
                Text = Localize.GetString("LABEL_Done"),
                Command = new Command(() => vm.assignContainersToBatch())
            };

            // Only the third platform (Windows Phone in OnPlatform's order) gets an icon.
            mainToolbarItem.Icon = Device.OnPlatform("", "", "classify.png");


            this.ToolbarItems.Add(mainToolbarItem);

            // Run after BindingContext is set so the bound controls see the loaded batch lists.
            vm.PopulateAllBatchesForSite();
            vm.PopulateBatchesForSiteNotCompleted();
        }





        protected override async void OnAppearing()
        {
            base.OnAppearing();
        }




        /// <summary>
        /// Validates one scanned or typed container ID, then clears and refocuses the entry box for
        /// the next scan.
        /// </summary>
        async void Changed_ContainerID(object s, QRCodeData qrCode)
        {
            if (validating) { return; }

            bool ContainerIsValid = true;

            try
            {
                validating = true;
                // Unsubscribed while checking so that alerts and focus changes do not fire this
                // handler again; the finally block re-subscribes.
                uiContainerID.Unfocused -= Changed_ContainerID;

                // On a decode error the box is cleared and refocused; blank input only clears it.
                // The early return still runs the finally block.
                if (!string.IsNullOrWhiteSpace(qrCode.ErrorMessage) || string.IsNullOrWhiteSpace(qrCode.OriginalInputValue)) 
                {
                    this.uiContainerID.Text = "";
                    if (!string.IsNullOrWhiteSpace(qrCode.OriginalInputValue))
                    {
                        this.uiContainerID.Focus();
                    }
                    return;
                }

                var containerID = qrCode.OriginalInputValue;

                // A unit ID decoded from the QR code takes precedence over the raw input.
                if (!string.IsNullOrWhiteSpace(qrCode.UnitID))
                {
                    containerID = qrCode.UnitID;
                }

                // Normalises the ID, e.g. " ab12 " becomes "AB12", so it matches the stored IDs.
                containerID = containerID.Trim().ToUpper();

                //setting as we may want to keep the original input value
                this.uiContainerID.Text = containerID;

                // A true result means the container is known, and the checks below read
                // vm.containerObject from this lookup.
                if (await vm.setContainerObjectByContainerID(containerID))   //we have a container already in mind
                {
                    //first test if container has been specified already
                    if (vm.containerHasBeenSpecifiedAlready(containerID))
                    {
                        // A repeat scan is never added again; answering Yes removes it, so
                        // scanning an ID twice takes it off the list.
                        ContainerIsValid = false;
                        msg = Localize.GetString("QUESTION_Container_already_specified_Remove_from_list");
                        if (await DisplayAlert("", msg, Localize.GetString("Yes"), Localize.GetString("No")))
                        {
                            vm.removeContainerFromListOfContainers(containerID);

                        }
                    }

                    // Each later check runs only if the earlier ones passed, so at most one alert
                    // is shown per scan.
                    if (ContainerIsValid)   //test if shipped
                    {
                        if (vm.containerObject.HZ_DateTimeShipped.HasValue)
                        {
                            ContainerIsValid = false;
                            var msg = string.Format(Localize.GetString("Container_Shipped_On_X"),
                                vm.containerObject.HZ_DateTimeShipped.Value.ToString("dd-MMM-yyyy  HH:mm"));
                            await DisplayAlert("", msg, Localize.GetString("Ok"));
                        }
                    }

                    if (ContainerIsValid)   //test if disposed
                    {
                        if (vm.containerObject.HZ_DateTimeDisposed.HasValue)
                        {
                            ContainerIsValid = false;
                            var msg = string.Format(Localize.GetString("Container_Disposed_On_X"),
                                vm.containerObject.HZ_DateTimeDisposed.Value.ToString("dd-MMM-yyyy  HH:mm"));
                            await DisplayAlert("", msg, Localize.GetString("Ok"));
                        }
                    }

                    if (ContainerIsValid)   //batchinfoobject for container is known
                    {
                        if (vm.batchInfoObjectForContainersCurrentBatch != null)
                        {
                            // Batch numbers are compared ignoring case and surrounding spaces.
                            // With no batch selected (batchInfoObject null), the else branch asks
                            // about reassigning.
                            if (vm.batchInfoObject != null && vm.batchInfoObjectForContainersCurrentBatch.HZ_BatchNo.ToUpper().Trim() == vm.batchInfoObject.HZ_BatchNo.ToUpper().Trim())
                            {
                                ContainerIsValid = false;
                                
                                var msg = Localize.GetString("MSG_Container_already_belongs_to_this_Batch");
                                await DisplayAlert("", msg, Localize.GetString("Ok"));
                            }
                            else //wants to reassign to another batch - might not be permissible
                            {
                                msg = string.Format(Localize.GetString("MSG_Container_already_belongs_to_Batch_X_X"),
                                    vm.batchInfoObjectForContainersCurrentBatch.HZ_Description,
                                    vm.batchInfoObjectForContainersCurrentBatch.HZ_BatchNo);

                                msg += Environment.NewLine + Environment.NewLine;
                                msg += Localize.GetString("MSG_Proceeding_will_assign_to_this_Batch");

                                msg += Environment.NewLine + Environment.NewLine;
                                msg += Localize.GetString("Proceed") + "?";

                                // The user's answer alone decides whether the reassignment goes
                                // ahead.
                                ContainerIsValid = await DisplayAlert("", msg, Localize.GetString("Yes"), Localize.GetString("No"));
                            }
                        }
                    }
                }
                else   //not known in hazmat
                {
                    ContainerIsValid = false;
                    msg = Localize.GetString("Container_not_known_to_HazMat");
                    await DisplayAlert("", msg, Localize.GetString("Ok"));
                }
                if (ContainerIsValid)
                {


                    // Adds the container object loaded by the lookup; no ID is passed.
                    vm.addContainerToListOfContainers();
                }
                this.uiContainerID.Text = "";
                this.uiContainerID.Focus();


            }
            finally
            {
                // Runs even if a check throws, so the page never stays locked in validating mode.
                validating = false;
                uiContainerID.Unfocused += Changed_ContainerID;
            }
        }


        /// <summary>
        /// Handles a change of batch selection; currentBatchInfoObject is compared with
        /// batchInfoObject to detect a real switch.
        /// </summary>
        async void indexChanged_Batch(object s, QRCodeData qrCode)
        {
            if (vm.currentBatchInfoObject != null)
            {
                // A prompt is needed only when the selection is cleared or moves to a different
                // batch number while containers are pending.
                if (vm.batchInfoObject == null || (vm.currentBatchInfoObject.HZ_BatchNo != vm.batchInfoObject.HZ_BatchNo))
                {
                    //ask if wants to proceed if list of containers specified is not empty - labels will be lost if proceed

                    if (vm.listContainerObjects != null && vm.listContainerObjects.Count() > 0)
                    {

                        msg = String.Format(Localize.GetString("MSG_X_Containers_specified_havent_been_assigned"), vm.listContainerObjects.Count().ToString());
                        msg += Environment.NewLine + Environment.NewLine;
                        msg += Localize.GetString("MSG_If_proceed_work_will_be_discarded");

                        msg += Environment.NewLine + Environment.NewLine;
                        msg += Localize.GetString("Proceed") + "?";


                        if (await DisplayAlert("", msg, Localize.GetString("Yes"), Localize.GetString("No")))
                        {
                            // Yes discards the pending containers; No restores the previous batch
                            // selection.
                            vm.reset();
                            if (vm.oAddToBatchObject.PARAM_RunInSequenceMode && vm.batchInfoObject != null)
                            {
                                vm.DeselectBatchIfItContainsAnyUnsequencedContainers();
                            }
                        }
                        else
                        {
                            vm.batchInfoObject = vm.currentBatchInfoObject;
                        }

                        // Returning here skips the check below; the Yes branch has already run it.
                        uiContainerID.Focus();
                        return;

                    }
                }
            }

            // In sequence mode a batch holding unsequenced containers gets deselected.
            if (vm.oAddToBatchObject.PARAM_RunInSequenceMode && vm.batchInfoObject != null)
            {
                vm.DeselectBatchIfItContainsAnyUnsequencedContainers();
            }
        }

        /// <summary>
        /// Always claims the back press and decides asynchronously whether to pop the page.
        /// </summary>
        protected override bool OnBackButtonPressed()
        {
            //ask if wants to proceed if list of containers specified is not empty - labels will be lost if proceed
            base.OnBackButtonPressed();

            // The confirmation must be awaited, but this override returns synchronously, so the
            // dialog and pop are queued on the main thread.
            Device.BeginInvokeOnMainThread(async () =>
            {
                if (vm.listContainerObjects != null && vm.listContainerObjects.Count() > 0)
                {

                    msg = String.Format(Localize.GetString("MSG_X_Containers_specified_havent_been_assigned"), vm.listContainerObjects.Count().ToString());
                    msg += Environment.NewLine + Environment.NewLine;
                    msg += Localize.GetString("MSG_If_proceed_work_will_be_discarded");

                    msg += Environment.NewLine + Environment.NewLine;
                    msg += Localize.GetString("Proceed") + "?";


                    if (await DisplayAlert("", msg, Localize.GetString("Yes"), Localize.GetString("No")))
                    {
                        // Pops only on Yes; No keeps the page and its pending containers.
                        Navigation.PopAsync();

                    }
                }
                else
                {
                   
                    Navigation.PopAsync();
                    
                }
                
            });

            // True stops the platform's default back navigation, leaving the pop to the queued
            // code above.
            return true; 
        }

    }
}
