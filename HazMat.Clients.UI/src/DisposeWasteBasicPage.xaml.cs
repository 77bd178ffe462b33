using System;
using System.Collections.Generic;

using Xamarin.Forms;

using MvvmHelpers;
using HazMat.Clients.Portable;
using HazMat.DataObjects;
using HazMat.DataObjects.HelperObjects;
using HazMat.Utils.Helpers;
using System.Threading.Tasks;

using System.Linq;

namespace HazMat.Clients.UI.Pages.HazMat
{
    public partial class DisposeWasteBasicPage : ContentPage
    {
        DisposeWasteViewModel vm;

        /// <summary>
        /// Falls back to the BindingContext when no view model was passed in, and caches the
        /// result.
        /// </summary>
        DisposeWasteViewModel ViewModel => vm ?? (vm = BindingContext as DisposeWasteViewModel);

        public System.Windows.Input.ICommand SelectedChange { get; set; }

        public System.Windows.Input.ICommand GroupChange { get; set; }

        List<string> BtnOptions = new List<string>();

        string Last = "";

        string msg = "";

        /// <summary>
        /// Starts at 1 so that SelectorChange returns early until the selection really moves away
        /// from index 1.
        /// </summary>
        int currentBtnGroupSelectedIndex = 1;

 
        public DisposeWasteBasicPage()
        {

            InitializeComponent();

            this.Icon = (FileImageSource)Device.OnPlatform("home.png", "", "");
            Padding = new Thickness(Device.OnPlatform(10, 10, 0), 20, Device.OnPlatform(10, 10, 0), 5);

            mainLayout.HeightRequest = App.ScreenHeight - Device.OnPlatform(200, 200, 0);

            moveFrom.Focus();
        }

        public DisposeWasteBasicPage(ref DisposeWasteViewModel vm) : this()
        {

            this.vm = vm;
            BindingContext = vm;

            this.ValidateTheParametersAsync();

        } // eom

        public DisposeWasteBasicPage(string displayName , List<HZP_MobileMenusAppletDetails> appParams)
            : this()
        {

            vm = new DisposeWasteViewModel(Navigation , appParams );
            BindingContext = vm;

            this.Padding = new Thickness(Device.OnPlatform(10, 10, 10), 20, Device.OnPlatform(10, 10, 10), 5);

            this.Title = displayName;  
            
            this.ValidateTheParametersAsync();
        
        } // eom




        /// <summary>
        /// Options are added in the order Zone, Unit, Batch, so each mode's index depends on which
        /// modes are allowed. Index 1 is Unit only when both Zone and Unit are allowed.
        /// </summary>
        async void ValidateTheParametersAsync()  
        {
            // Offer only the selection modes that are allowed. 
            // Note that the disposeUnits variables are initialised in the vm

            if (vm.disposeUnits.gbAllowDisposalByZone)
            {
                BtnOptions.Add(Localize.GetString("Zone"));
            } 

            if (vm.disposeUnits.gbAllowDisposalByUnit)
            {
                BtnOptions.Add(Localize.GetString("Unit"));
            } 

            if (vm.disposeUnits.gbAllowDisposealByBatch)
            {
                BtnOptions.Add(Localize.GetString("Batch"));
            } 

            // With a single selection mode there is nothing to choose.

            if (BtnOptions.Count == 1)
            {
                // With a single mode the group stays hidden and its Items are never assigned.
                btnGroup.IsVisible = false;
            }
            else
            {
                btnGroup.Items = BtnOptions;
            }


            // A preset disposal zone is checked once, when the page is built. The user is alerted
            // if the zone is not found.
            if (!string.IsNullOrWhiteSpace(vm.disposeUnits.PARAM_DisposalZoneID))
            {

                // A disposal zone is preset in the SFM parameters. This is the Disposal Zone for all disposals.
                // Check the if disposal zone is valid.......

                if (!await vm.setDisposeZoneByString(vm.disposeUnits.PARAM_DisposalZoneID))
                {

                    msg = string.Format(Localize.GetString("MSG_Disposal_Zone_X_does_not_exist"), vm.disposeUnits.PARAM_DisposalZoneID);

                    await DisplayAlert("", msg, Localize.GetString("Ok"));

                }

            }
           
        } // eom




        protected override async void OnAppearing()
        {


            base.OnAppearing();

            // The 3 second wait lets the page settle before the unit barcode entry takes focus.
            if (SelectedMode() == Localize.GetString("Unit"))
            {

                await Task.Delay(3000);

                moveFrom.Focus(); 

            }




        }

        void  UpdatePage()
        {




        } // eom

        string SelectedMode()
        {
            if (BtnOptions.Count == 1)
                return BtnOptions[0];
            int i = btnGroup.SelectedIndex;
            return i >= 0 && i < BtnOptions.Count ? BtnOptions[i] : "";
        }

        public void OnResume()
        {
            
            UpdatePage();

        }



        async void sourceChanged(object s ,   QRCodeData qrCode)
        {

            // Scans are only handled while Unit mode is selected.
            if (SelectedMode() == Localize.GetString("Unit"))
            {

                if (!string.IsNullOrWhiteSpace(qrCode.ErrorMessage))
                    return;

                // Verify that the return is correct. May have pulled the wrong data!

                if (string.IsNullOrWhiteSpace(qrCode.OriginalInputValue))
                    return;



                // Parse out the Unit From the QR Code

                string UnitID = qrCode.OriginalInputValue;

                // A unit ID parsed from the code takes precedence over the raw scanned text.
                if (!string.IsNullOrWhiteSpace(qrCode.UnitID))
                    UnitID = qrCode.UnitID;



                // The ID is normalised so repeated scans compare equal. For example, " ab12 " and
                // "AB12" both become "AB12".
                UnitID = UnitID.Trim().ToUpper();




                // A repeat scan of the same unit is ignored, so the filter does not run twice.
                if (UnitID == this.Last)
                    return;


                moveFrom.Text = UnitID;

                // Last keeps the normalised ID. The entry is cleared further down, but Last is
                // not.
                this.Last = moveFrom.Text;
                



                bool BlockSpinner = false;

                ViewModel.Filter = moveFrom.Text;
                ViewModel.FilterBy = "UNIT";

                // The filter may set promptForCampaignPassword, which decides where focus goes
                // next.
                await vm.ExecuteFilterStorageUnitsAsync(BlockSpinner);


                if (vm.promptForCampaignPassword)
                {

                    // The 200 ms delay lets the entry update before focus moves to it.
                    ePassword.Text = ""; await Task.Delay(200); ePassword.Focus();

                }
                else
                {
                    moveFrom.Text = ""; await Task.Delay(200); moveFrom.Focus();
                }



            }



        }


        async void validateThePassword(object s, EventArgs e)
        {

            if (vm.validateThePasswordAgainstTheCampaignPassword() == true)
            {

                // Containers are added only after the campaign password matches.
                vm.addContainersToListOfContainers(vm.disposeUnits.PARAM_InBasicMode);
                vm.promptForCampaignPassword = false;

                // Only Unit mode clears and refocuses the scan entry for the next barcode.
                if (ViewModel.FilterBy == "UNIT")
                {
                    moveFrom.Text = ""; await Task.Delay(200); moveFrom.Focus();
                }

                

            }
            else
            {

                await DisplayAlert("", Localize.GetString("MSG_Password_is_invalid"), Localize.GetString("Ok"));

                // On a failed password the field is cleared and refocused so the user can retry.
                ePassword.Text = "";
                ePassword.Focus();

            }

        }


        void textChanged(object s, EventArgs e)
        {

            // In every mode except Unit, editing the text drops the filter and empties the grouped
            // grid.
            if (SelectedMode() != Localize.GetString("Unit"))

            {
                this.Last = "";
                ViewModel.Filter = "";
                ViewModel.FilterBy = "";
                vm.StorageUnitsGrouped.ReplaceRange(new ObservableRangeCollection<GroupedStorageUnitCollection<string, Storage_Xref_Waste>>());

            }


        }

        async void selectedMoveFromChange(object s, QRCodeData qrCode)
        {
            bool discardCurrentListOfContainers = false;

            // Is there any data inthe list of containers......

            if (vm.getNumberOfContainersSelectedForDisposal() > 0)
            {

                if (ViewModel.FilterBy == "BATCH")
                {


                    // The discard prompt appears only when the chosen batch differs from the
                    // current one. A new choice while none is current counts as different.
                    if (vm.currentFromBatchObject != null && (vm.FromBatchObject == null || vm.currentFromBatchObject.HZ_BatchNo != vm.FromBatchObject.HZ_BatchNo))
                    {

                        // Process is if the Move FROM Zone data entry has changed THEN the FromZoneObject 
                        // will be different and the record will be different and NEW.
                        // Soo........ Check to see if this returned record is different from the current record, 
                        // before prompting the user to change the location.

                        discardCurrentListOfContainers = true;

                    }
                    else
                    {

                        return; // no change

                    }

                    
                
                } else
                {

                    // The same check as for batches, comparing zone codes instead.
                    if (vm.currentFromZoneObject != null && (vm.FromZoneObject == null || vm.currentFromZoneObject.HZ_Zone != vm.FromZoneObject.HZ_Zone))
                    {

                        // Process is if the Move FROM Zone data entry has changed THEN the FromZoneObject 
                        // will be different and the record will be different and NEW.
                        // Soo........ Check to see if this returned record is different from the current record, 
                        // before prompting the user to change the location.

                        discardCurrentListOfContainers = true;

                    }
                    else
                    {

                        return; // no change

                    }


                }


            }




            // Prompt the user whether its is OK to change the  Location.
            // If its yes - reinit the List of Containers as the user has to reselect the new units of
            // storage.....

            if (discardCurrentListOfContainers == true)
            {

                msg = Localize.GetString("QUESTION_Discard_your_work_in_progress");

                if (await DisplayAlert("", msg, Localize.GetString("Yes"), Localize.GetString("No")) == false)
                {

                    if (ViewModel.FilterBy == "BATCH")
                    {
                        // Answering No puts the previous batch back and leaves the selection
                        // unchanged.
                        vm.FromBatchObject = vm.currentFromBatchObject;
                    }
                    else
                    {
                        vm.FromZoneObject = vm.currentFromZoneObject;
                    }


                    return;
                }


            } // eom






            // Clear All The Contaniers.............

            // If the source is from the database Zone then the user changed the Zone.
            // We nebd to get the records for the mew ZOne......
            // Otherwise the location has been cleared by clicking the x in the entry.








            // Clear all the selected Units!
            vm.promptForCampaignPassword = false;
            // From here the current selection is dropped and a new filter is applied.
            vm.refreshNumberOfContainersSpecified();


            // Tells the grid to clear its select-all state.
            MessagingCenter.Send(Globals.App, "Dispose_ContentPage_Deselect_SelectAll", 0);




            if (SelectedMode() == Localize.GetString("Zone"))
            {

                bool BlockSpinner = false;

                if (qrCode == null || qrCode.SelectedItem == null)
                {
                   // A missing or cleared selection resets the filter, and the query then runs
                   // with an empty filter.
                   pMoveFrom.SelectedItem = null;
                   this.Last = "";
                   ViewModel.Filter = "";

                }
                else
                {

                    pMoveFrom.SelectedItem = (HZP_Zone)qrCode.SelectedItem;

                    HZP_Zone ee = (HZP_Zone)qrCode.SelectedItem;

                    // Choosing the same zone again, compared trimmed and upper-cased, changes
                    // nothing.
                    if ( ee.HZ_Zone.Trim().ToUpper() == this.Last )
                        return;

                    this.Last = ee.HZ_Zone.Trim().ToUpper();
                    ViewModel.Filter = Last;

                  
                }

                ViewModel.FilterBy = "ZONE";

                await vm.ExecuteFilterStorageUnitsAsync(BlockSpinner);


            }
            else if (SelectedMode() == Localize.GetString("Batch"))
            {
                bool BlockSpinner = false;

                if (qrCode == null || qrCode.SelectedItem == null)
                {
                    pBatchFrom.SelectedItem = null;
                    this.Last = "";
                    ViewModel.Filter = "";

                }
                else
                {

                    pBatchFrom.SelectedItem = (HZP_Batch_Info)qrCode.SelectedItem;

                    HZP_Batch_Info ee = (HZP_Batch_Info)qrCode.SelectedItem;

                    // Choosing the same batch again, compared trimmed and upper-cased, changes
                    // nothing.
                    if (ee.HZ_BatchNo.Trim().ToUpper() == this.Last)
                        return;

                    this.Last = ee.HZ_BatchNo.Trim().ToUpper();
                    ViewModel.Filter = Last;


                }

                ViewModel.FilterBy = "BATCH";

                await vm.ExecuteFilterStorageUnitsAsync(BlockSpinner);
            }


            // As the query is run asyc, the check for the campaign password was already checked...
            if (vm.promptForCampaignPassword)
            {

                // The awaited filter may have set the password prompt, so focus moves to the
                // password entry.
                ePassword.Text = ""; await Task.Delay(200); ePassword.Focus();

            }



        }

        void selectedDisposalZoneChange(object s, QRCodeData qrCode)
        {

            // A null code or selection clears the disposal zone picker.
            if (qrCode == null || qrCode.SelectedItem == null)
            {

                moveTo.SelectedItem = null;

                return;
            }

            moveTo.SelectedItem = (HZP_Zone)qrCode.SelectedItem;


        }

        async void SelectorChange(object s, EventArgs e)
        {

            // Check for No change..........
            if ( btnGroup.SelectedIndex == this.currentBtnGroupSelectedIndex )
                return;

            // Is there any data inthe list of containers......

            if (vm.getNumberOfContainersSpecified() > 0)
            {
                // Changing mode with containers already specified asks before discarding them.
                msg = Localize.GetString("QUESTION_Discard_your_work_in_progress");

                if (await DisplayAlert("", msg, Localize.GetString("Yes"), Localize.GetString("No")) == false)
                {
                    // Restoring the index raises SelectorChange again. That call returns at once
                    // because the index now equals the stored one.
                    btnGroup.SelectedIndex = this.currentBtnGroupSelectedIndex;
                    return;
                }

            }

            // The new index is stored only after the user accepts the change or nothing needed
            // confirming.
            this.currentBtnGroupSelectedIndex = btnGroup.SelectedIndex;

            vm.promptForCampaignPassword = false;
            vm.refreshNumberOfContainersSpecified();

            // Notify the VM to clear the list of selected containers in the grid.

            MessagingCenter.Send(Globals.App, "Dispose_ContentPage_Deselect_SelectAll", 0);



            // Modes are matched by their localized label, not by index, because indexes shift with
            // the allowed modes.
            if (btnGroup.Items[btnGroup.SelectedIndex] == Localize.GetString("Zone"))
            {

                FromZonePicker.IsVisible = true;
                FromUnitText.IsVisible = false;
                FromBatchPicker.IsVisible = false;

                lblFromZone.Text = Localize.GetString("Source_Zone");

                ViewModel.FilterBy = "ZONE";

            }
            else if (btnGroup.Items[btnGroup.SelectedIndex] == Localize.GetString("Batch"))
            {

                FromZonePicker.IsVisible = false;
                FromUnitText.IsVisible = false;
                FromBatchPicker.IsVisible = true;

                lblFromZone.Text = Localize.GetString("Batch_ID");

                ViewModel.FilterBy = "BATCH";

            }
            else if (btnGroup.Items[btnGroup.SelectedIndex] == Localize.GetString("Unit"))
            {
                FromZonePicker.IsVisible = false;
                FromUnitText.IsVisible = true;
                FromBatchPicker.IsVisible = false;

                lblFromZone.Text = Localize.GetString("Storage_Unit_ID_Barcode");

                ViewModel.FilterBy = "UNIT";
       
            }

            // Every filter input and result list is reset, so the new mode starts empty.
            this.Last = "";

            vm.FromZone = "";
            pMoveFrom.SelectedItem = null;
            pBatchFrom.SelectedItem = null;

            ViewModel.Filter = "";

            vm.StorageUnits.ReplaceRange(new ObservableRangeCollection<Storage_Xref_Waste>());
            vm.StorageUnitsGrouped.ReplaceRange(new ObservableRangeCollection<GroupedStorageUnitCollection<string, Storage_Xref_Waste>>());
            vm.IsBusy = false; // switch off spinner after clearing the datagrid. Spinning straight after clear does not work in UI.
        }




    } // eoc



}
