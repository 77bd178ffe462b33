/*
 * Builds the tabbed screen for creating new units and runs the create-and-print sequence behind
 * its Done toolbar button. The second constructor makes one NewUnitViewModel and passes it by
 * reference to the basic tab and, when labels are needed off iOS, a printing tab, so every tab
 * edits the same model. performTransaction blocks re-entry with IsBusy and asks the view model to
 * create containers one at a time. It reports each result, prints labels with a retry prompt,
 * shows a summary, then syncs and clears the selections. On Android, appearing and disappearing
 * switch the app-wide keyboard mode between pan and resize.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.Threading.Tasks;

using HazMat.Clients.Portable;
using HazMat.DataObjects;
using HazMat.DataObjects.HelperObjects;

using Xamarin.Forms;
using Xamarin.Forms.PlatformConfiguration;
using Xamarin.Forms.PlatformConfiguration.AndroidSpecific;
using ImageCircle.Forms.Plugin;
using Syncfusion.SfComboBox.XForms;
using MvvmHelpers;

namespace HazMat.Clients.UI.Pages.HazMat
{
    class NewUnitNavigationPage : Xamarin.Forms.TabbedPage
    {
        /// <summary>
        /// Created only by the second constructor and handed by reference to each child tab, so
        /// tabs and this page share one model.
        /// </summary>
        NewUnitViewModel vm;
        string msg = "";

        public NewUnitNavigationPage() : base()
        {
            var settingsToolbarButton = new ToolbarItem
            {
                Text = Localize.GetString("LABEL_Done"),
                Command = new Command(() =>
                {
                    performTransaction();
                })
            };

            // Device.OnPlatform takes iOS, Android and Windows values in that order, so only the
            // Windows button gets the image.
            settingsToolbarButton.Icon = (FileImageSource)Device.OnPlatform("", "", "createAction.png");

            ToolbarItems.Add(settingsToolbarButton);
        }

        /// <summary>
        /// Chains to the parameterless constructor first, so the Done button exists before the tabs
        /// are added.
        /// </summary>
        public NewUnitNavigationPage(string displayName, List<HZP_MobileMenusAppletDetails> appParams) : this()
        {
            this.Title = displayName;

            vm = new NewUnitViewModel(Navigation, appParams);
            vm.newUnit.NumberOfUnitLabels = 0; //default to 0 - normal for Waste details.

            this.Children.Add(new Pages.HazMat.NewUnitBasicPage(ref vm));

            // The printing tab is added only off iOS and only when the unit asks for a nonzero
            // number of labels.
            if (Device.RuntimePlatform != "iOS" && vm.newUnit.giNoOfLabelsRequired != 0)
            {
                this.Children.Add(new Pages.HazMat.NewUnitPrintingPage(ref vm));
            }
        }

        protected override void OnAppearing()
        {
            base.OnAppearing();


            if (Device.RuntimePlatform == "Android")
            {
                // Pan keeps the tabs from being squeezed when the keyboard opens. The setting is
                // app-wide, so OnDisappearing puts Resize back.
                Xamarin.Forms.Application.Current.On<Android>().UseWindowSoftInputModeAdjust(WindowSoftInputModeAdjust.Pan);
            }

            UpdatePage();
        }

        protected override void OnDisappearing()
        {
            base.OnDisappearing();

            if (Device.RuntimePlatform == "Android")
            {
                Xamarin.Forms.Application.Current.On<Android>().UseWindowSoftInputModeAdjust(WindowSoftInputModeAdjust.Resize);
            }
        }

        private void UpdatePage(bool forceRefresh = false)
        {
            // Loads data only when the code list is present but empty, or when forced. If vm or
            // WasteCodes is null, null == 0 is false, so nothing loads unless forced.
            if (vm?.WasteCodes?.Count == 0 || forceRefresh)
            {
                vm?.LoadAllCommand?.Execute(forceRefresh);
            }
        }

        async void performTransaction()
        {
            // Stops a second tap on Done from starting a parallel run while one is in progress.
            if (vm.IsBusy)
            {
                return;
            }

            vm.IsBusy = true;

            bool IsFirstCall = true;
            int NumberOfContainersCreated = 0;
            bool ContinueAutoGenLoop = true;
            // Computed once before the loop, so every container in this run follows the same
            // printing decision.
            bool LabelsAreRequired = (Device.RuntimePlatform != "iOS" && vm.newUnit.StorageUnitPrinter != null && vm.newUnit.NumberOfUnitLabels > 0);

            // Runs once per requested container. For example, with NumberOfContainersToAutogen = 3
            // the counter takes the values 1, 2 and 3.
            for (var unitCounter = 1; unitCounter <= vm.NumberOfContainersToAutogen; unitCounter++)
            {
                // Set per container, not per action: once one action in a result succeeds, the
                // later actions in that result also take the success branch.
                bool successful = false;
                List<Msg_Action> result = await vm.PerformNewUnitOperation(IsFirstCall);
                string StorageUnit = "";
                string TrackingID = "";

                if (result.Count > 0)
                {
                    foreach (var action in result)
                    {
                        // An action of type 0 means success. Its unit and tracking IDs are kept
                        // for label printing after the action loop.
                        if (action.Type == 0) //everything ok 
                        {
                            StorageUnit = action.UnitIDs;
                            TrackingID = action.TrackingIDs;
                            NumberOfContainersCreated++;
                            successful = true;
                        }

                        if (successful)
                        {
                            if (LabelsAreRequired)
                            {
                                if (vm.NumberOfContainersToAutogen == 1)
                                {
                                    msg = action.Message + Environment.NewLine + Environment.NewLine + Localize.GetString("Now_going_to_print_labels_so_ensure_printer_is_powered_on");
                                    await DisplayAlert("", msg, Localize.GetString("Ok"));
                                }
                                else
                                {
                                    // In a multi-container run, the "power on the printer" warning
                                    // is shown only once, while IsFirstCall is still true.
                                    if (IsFirstCall)
                                    {
                                        await DisplayAlert("", string.Format(Localize.GetString("Now_going_to_print_labels_so_ensure_printer_is_powered_on")), Localize.GetString("Ok"));
                                    }
                                }
                            }
                            else
                            {
                                if (vm.NumberOfContainersToAutogen == 1)
                                {
                                    await DisplayAlert("", action.Message, Localize.GetString("Ok"));
                                }
                            }
                        }
                        else
                        {
                            // Only a failure before the last container offers a choice to go on.
                            // With 3 containers, a failure on container 2 gives 2 <= 2, so the
                            // user sees a Yes/No prompt. A failure on container 3 just shows an OK
                            // message.
                            if (unitCounter <= vm.NumberOfContainersToAutogen - 1)
                            {
                                msg = "Error processing Container (" + unitCounter.ToString() + " of " + vm.NumberOfContainersToAutogen.ToString() +
                                ")." + Environment.NewLine + Environment.NewLine +
                                action.Message +
                                Environment.NewLine + Environment.NewLine +
                                "Do you want to proceed to process the remaining Containers?";
                                ContinueAutoGenLoop = await DisplayAlert("", msg, Localize.GetString("Yes"), Localize.GetString("No"));
                            }
                            else
                            {
                                if (vm.NumberOfContainersToAutogen == 1)
                                {
                                    await this.DisplayAlert("", action.Message, Localize.GetString("Ok"));
                                }
                                else
                                {
                                    msg = "Error processing Container (" + unitCounter.ToString() + " of " + vm.NumberOfContainersToAutogen.ToString() +
                                      ")." + Environment.NewLine + Environment.NewLine +
                                      action.Message;
                                    await DisplayAlert("", msg, Localize.GetString("Ok"));
                                }
                            }
                        }
                        // Cleared after the first action, so later create calls and prompts know
                        // this is not the first container.
                        IsFirstCall = false;
                        if (ContinueAutoGenLoop == false)
                        {
                            break;
                        }
                    }
                }
                // Answering No inside the action loop also ends the outer container loop here.
                if (ContinueAutoGenLoop == false)
                {
                    break;
                }

                if (successful)
                {
                    await Task.Delay(100); //if multiples then provide some breathing space.

                    //LABEL PRINTING
                    if (LabelsAreRequired)
                    {
                        // Repeats printing until it succeeds or the user answers No. Label type 0
                        // means the print worked.
                        bool Retry = true;
                        do
                        {
                            var Label = await vm.PrintLabels(StorageUnit, TrackingID);
                            if (Label.Type != 0)
                            {
                                Retry = await DisplayAlert("", Label.Message + " " + Localize.GetString("Retry"), Localize.GetString("Yes"), Localize.GetString("No"));
                            }
                            else
                            {
                                Retry = false;
                            }
                            await Task.Delay(100); //if multiples then provide some breathing space.
                        } while (Retry == true);
                    }
                }

            }

            // For example, 2 of 3 created gives "(2 of 3) Containers were created successfully."
            // Single-container runs skip this because their message was shown per action.
            if (vm.NumberOfContainersToAutogen > 1 && NumberOfContainersCreated > 0)
            {

                msg = "(" + NumberOfContainersCreated.ToString() + " of " + vm.NumberOfContainersToAutogen.ToString() +
                    ") Containers were created successfully.";
                await DisplayAlert("", msg, Localize.GetString("Ok"));

            }

            // Syncs and clears the chosen unit, object, type and waste code only when at least one
            // container was made, so after a full failure the form keeps its entries for another
            // try.
            if (NumberOfContainersCreated > 0)
            {
                vm.SyncCreated();

                vm.StorageUnit = null;
                vm.StorageUnitObject = null;
                vm.StorageUnitType = null;
                vm.WasteCode = null;
            }

            // Returns to the basic tab before the busy flag is released.
            CurrentPage = Children[0];

            vm.IsBusy = false;
        }
    }
}
