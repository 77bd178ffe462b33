/*
 * Collects the container, the item to pack (by serial number or by tracking ID) and an optional
 * replacement tracking ID, and pushes each scanned or typed value into the ExitSignViewModel it
 * shares with the other tabs. The constructor that takes the view model binds to it, fills the
 * search selector and hides field groups according to the configuration flags on vm.exitSign, then
 * has the view model resolve the configured waste code. Each entry handler checks its value
 * through the view model and, when the check fails, clears the field and shows an alert. The
 * tracking, serial and replacement handlers detach themselves from Unfocused while they run and
 * reattach in finally, so an Unfocused event raised during an awaited lookup or alert does not
 * start a second run.
 */
using HazMat.Clients.Portable;
using HazMat.DataObjects;
using System;
using System.Collections.Generic;
using System.Text;
using Xamarin.Forms;
using HazMat.DataObjects.HelperObjects;

namespace HazMat.Clients.UI.Pages.HazMat
{
    public partial class ExitSignBasicPage : ContentPage
    {

        /// <summary>
        /// Falls back to casting BindingContext when vm is unset, and yields null if the context is
        /// not an ExitSignViewModel; the handlers below use vm directly.
        /// </summary>
        private ExitSignViewModel ViewModel => vm ?? (vm = BindingContext as ExitSignViewModel);

        private ExitSignViewModel vm;

        private string msg;

        /// <summary>
        /// Order matters: searchGroup_SelectedItemChange treats index 0 as serial-number mode and
        /// any other index as tracking-ID mode.
        /// </summary>
        private List<string> BtnOptions = new List<string>
        {
            Localize.GetString("Serial_No", ""),
            Localize.GetString("Tracking_ID", ""),
        };


        /// <summary>
        /// Last container ID accepted by esInToUnit_Completed, already trimmed and upper-cased, so
        /// a repeated completion with the same value is ignored.
        /// </summary>
        string Last = "";
        /// <summary>
        /// Last replacement tracking ID handled by esReplacementTrackingID_Completed, compared
        /// after trimming and upper-casing.
        /// </summary>
        string LastTrackingID = "";


        public ExitSignBasicPage()
        {
            InitializeComponent();
            // Puts focus on the container field first, since packing starts from the container.
            esInToUnit.Focus();
        }


        /// <summary>
        /// The view model comes from the navigation page, which hands the same instance to every
        /// tab, so values set here are visible to the detail and nuclide tabs and to the pack
        /// action.
        /// </summary>
        public ExitSignBasicPage(ref ExitSignViewModel vm) : this()
        {
            this.vm = vm;
            this.BindingContext = vm;

            // Device.OnPlatform takes the iOS, Android and Windows Phone values in that order, so
            // the horizontal padding is 10 on iOS and Android and 0 on Windows Phone.
            Padding = new Thickness((int)Device.OnPlatform(10, 10, 0), 20, (int)Device.OnPlatform(10, 10, 0), 5);

            searchGroup.Items = BtnOptions;

            // Runs as async void from the constructor, so the constructor does not wait for the
            // waste-code lookup and the caller never sees its exceptions.
            ValidateTheParametersAsync();
        }

        async void ValidateTheParametersAsync()
        {
            // Basic mode has no waste-code entry, so that group is hidden.
            if (vm.exitSign.gbUSEBASICMODE)
            {
                groupWasteCode.IsVisible = false;
            }

            // The replacement tracking ID group is only offered when preprinted tracking labels
            // are in use.
            if (!vm.exitSign.gbUSETRACKINGPREPRINTS)
            {
                groupReplacementID.IsVisible = false;
            }

            await vm.setWasteCodeByString(vm.exitSign.gsWASTECODE);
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

        /// <summary>
        /// Looks up the entered tracking ID. If no item is found, it clears the field and alerts.
        /// It then checks whether the item already sits in a container of the configured
        /// packed-unit type.
        /// </summary>
        private async void esTrackingID_CompletedAsync(object sender, QRCodeData e)
        {
            try
            {
                esTrackingID.Unfocused -= esTrackingID_CompletedAsync;

                if (!string.IsNullOrWhiteSpace(esTrackingID.Text))
                {
                    var item = await vm.setTrackingIDObjectAsync(esTrackingID.Text);
                    // False means the view model found no tracked item for this ID.
                    if (!item)
                    {
                        msg = $"No Tracked Item exists for the Tracking ID ({esTrackingID.Text}).";
                        esTrackingID.Text = "";
                        await DisplayAlert("", msg, "Ok");
                    }

                    // The duplicate-packing check only runs when a packed-unit type is configured.
                    // A non-null unit means the item is already packed into that type, so both the
                    // entry and vm.TrackingID are cleared.
                    if (!String.IsNullOrWhiteSpace(vm.exitSign.gsPACKEDUNITTYPE))
                    {
                        HZP_Storage_Units existingUnit = await vm.checkIfItemAlreadyPackedIntoUnitOfThisUnitType(esTrackingID.Text, vm.exitSign.gsPACKEDUNITTYPE);
                        if (existingUnit != null)
                        {
                            msg = $"The Tracked Item ({esTrackingID.Text}) has already been packed into a ({vm.exitSign.gsPACKEDUNITTYPE}) Container Type." + Environment.NewLine + Environment.NewLine + $"The Packing Container is ({existingUnit.HZ_Unit}) and is located at ({existingUnit.HZ_Site} / {existingUnit.HZ_Zone}).";
                            esTrackingID.Text = "";
                            vm.TrackingID = null;
                            await DisplayAlert("", msg, "Ok");
                        }

                    }
                }
            }
            finally
            {
                esTrackingID.Unfocused += esTrackingID_CompletedAsync;
            }


        }

        /// <summary>
        /// Resolves the item from its serial number. On a failed lookup it clears the tracking ID
        /// state and shows an alert.
        /// </summary>
        private async void esSerialNo_CompletedAsync(object sender, QRCodeData e)
        {
            try
            {
                esSerialNo.Unfocused -= esSerialNo_CompletedAsync;
                if (!string.IsNullOrWhiteSpace(esSerialNo.Text))
                {
                    var item = await vm.setrackingID_ExtensionBySerialAsync(esSerialNo.Text);
                    if (!item)
                    {
                        msg = $"No Tracked Item exists for the Serial # ({esSerialNo.Text}).";
                        esTrackingID.Text = "";
                        vm.TrackingID = null;
                        await DisplayAlert("", msg, "Ok");
                    }
                }

            }
            finally
            {
                esSerialNo.Unfocused += esSerialNo_CompletedAsync;
            }




        }

        /// <summary>
        /// Switching modes clears the other mode's values in the view and view model, so the pack
        /// action only sees the fields for the chosen mode. Serial mode also shows the replacement
        /// group again when preprints are enabled, because tracking-ID mode hides it.
        /// </summary>
        private void searchGroup_SelectedItemChange(object sender, EventArgs e)
        {
            if (searchGroup.SelectedIndex == 0)
            {
                vm.PackBySerial = true;
                lblSearchTerm.Text = Localize.GetString("Serial_No", "");
                esSerialNo.IsVisible = true;
                esTrackingID.IsVisible = false;
                esTrackingID.Text = "";
                vm.TrackingID = null;
                vm.exitSign.trackingIdObject = null;

                if (vm.exitSign.gbUSETRACKINGPREPRINTS)
                {
                    groupReplacementID.IsVisible = true;
                }
            }
            else
            {
                vm.PackBySerial = false;
                lblSearchTerm.Text = Localize.GetString("Tracking_ID", "");
                esSerialNo.IsVisible = false;
                esSerialNo.Text = "";
                vm.SerialNo = null;
                esReplacementTrackingID.Text = "";
                vm.prePrintedTrackingID = null;
                esTrackingID.IsVisible = true;
                groupReplacementID.IsVisible = false;
            }
        }

        /// <summary>
        /// Ignores scans that carry an error or have no input. It prefers the decoded UnitID over
        /// the raw input, for example a raw value with UnitID " ab12 " becomes "AB12". The value is
        /// then normalised, written back to the entry and looked up as a storage unit.
        /// </summary>
        async void esInToUnit_Completed(object sender, QRCodeData qrCode)
        {
            if (!string.IsNullOrWhiteSpace(qrCode.ErrorMessage) || string.IsNullOrWhiteSpace(qrCode.OriginalInputValue))
            {
                return;
            }

            string unitID = qrCode.OriginalInputValue;
            if (!string.IsNullOrWhiteSpace(qrCode.UnitID))
            {
                unitID = qrCode.UnitID;
            }

            unitID = unitID.Trim().ToUpper();

            if (unitID == Last)
            {
                return;
            }

            esInToUnit.Text = unitID;
            // Last is set before the lookup and cleared when the unit is not found, so re-entering
            // that ID looks it up again.
            Last = unitID;

            if (!(await vm.setStorageUnitObjectByString(unitID)))
            {
                await DisplayAlert("", $"The Container ({unitID}) dose not exist.", "Ok");
                esInToUnit.Text = "";
                Last = "";
            }
        }

        /// <summary>
        /// Takes a new tracking ID to assign to a serial-packed item and rejects it when the view
        /// model reports the ID is already in use. Otherwise the normalised ID is written back to
        /// the entry.
        /// </summary>
        private async void esReplacementTrackingID_Completed(object sender, QRCodeData qrCode)
        {
            try
            {
                esReplacementTrackingID.Unfocused -= esReplacementTrackingID_Completed;

                if (!string.IsNullOrWhiteSpace(qrCode.ErrorMessage) || string.IsNullOrWhiteSpace(qrCode.OriginalInputValue))
                {
                    return;
                }

                string trackingID = qrCode.OriginalInputValue;
                trackingID = trackingID.Trim().ToUpper();

                // The same accepted ID twice in a row is skipped once and the memory is reset, so a
                // third identical entry is checked again.
                if (trackingID == LastTrackingID)
                {
                    LastTrackingID = "";
                    return;
                }

                LastTrackingID = trackingID;

                // On rejection the entry, vm.prePrintedTrackingID and LastTrackingID are all
                // reset, so the same ID entered again is checked again rather than skipped.
                if (await vm.trackingIDAlreadyExists(trackingID))
                {
                    msg = $"The Tracking ID ({trackingID}) may not be assigned to this item because it is already being used to track another item.";
                    await DisplayAlert("", msg, "Ok");

                    esReplacementTrackingID.Text = "";
                    vm.prePrintedTrackingID = null;
                    LastTrackingID = "";
                }
                else
                {
                    esReplacementTrackingID.Text = trackingID;
                }
            }
            finally
            {
                esReplacementTrackingID.Unfocused += esReplacementTrackingID_Completed;
            }



        }
    }

}
