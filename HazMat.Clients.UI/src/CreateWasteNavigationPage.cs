/*
 * Builds the create-waste tabbed screen around a single CreateWasteViewModel that is passed to the
 * basic and weight tabs, and also to the printing and "more" tabs when their parameters call for
 * them. The Done toolbar item runs createWaste. That method validates storage unit, unit type,
 * profile, unit of measure, quantified status and quantity, then asks for confirmation, records
 * GPS and calls CreateRecord. It then shows the returned messages, prints labels with retry,
 * syncs, and resets the quantities for the next entry. Appearing switches Android's keyboard mode
 * to Resize and loads reference data when no waste codes are loaded; disappearing switches it back
 * to Pan.
 */
using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using Xamarin;
using Xamarin.Forms;
using Xamarin.Forms.PlatformConfiguration;
using Xamarin.Forms.PlatformConfiguration.AndroidSpecific;
using HazMat.Clients.Portable;
using HazMat.DataObjects;
using HazMat.DataObjects.HelperObjects;
using static HazMat.DataObjects.HelperObjects.Msg_Action;
using HazMat.Utils.Helpers;
using ZXing.Net.Mobile.Forms;

namespace HazMat.Clients.UI.Pages.HazMat
{
    class CreateWasteNavigationPage : Xamarin.Forms.TabbedPage
    {

        /// <summary>
        /// Created in the parameterised constructor and shared by reference with every child tab.
        /// Null when only the parameterless constructor runs.
        /// </summary>
        CreateWasteViewModel vm;
        public CreateWasteNavigationPage()
        {

            // The icon string is empty for the first two platform arguments, so only the third
            // platform gets an image. The command calls the async void createWaste, which handles
            // its own exceptions.
            ToolbarItems.Add(new ToolbarItem
            {
                Icon = Device.OnPlatform("", "", "createAction.png"),
                Text = Localize.GetString("LABEL_Done"),
                Command = new Command(() =>
                {
                    createWaste();
                })
            });
        }

        public CreateWasteNavigationPage(string displayName, List<HZP_MobileMenusAppletDetails> appParams)
            : this()
        {

            Title = displayName;

            // These defaults are set before any child page is built, so each tab bound to vm
            // starts with a compliance date of now and zero label counts.
            vm = new CreateWasteViewModel(this.Navigation, appParams);
            vm.newWaste.ComplianceDate = DateTime.Now;
            vm.newWaste.NumberOfTrackingIDLabels = 0;
            vm.newWaste.NumberOfUnitLabels = 0;


            Children.Add(new CreateWasteBasicPage(ref vm));
            Children.Add(new CreateWasteWeightPage(ref vm));


            // The printing tab is never added on iOS. Elsewhere it is added only when at least one
            // label-count parameter is non-zero.
            if (Device.RuntimePlatform != "iOS")
            {
                if (vm.newWaste.giParamNumTrckdItemLabels != 0 || vm.newWaste.giParamNumOfUnitLabels != 0)
                {
                    Children.Add(new CreateWastePrintingPage(ref vm));
                }
            }

            // The "more" tab is added when any of its four fields is either preset or prompted,
            // which are the cases in which that page leaves a field visible.
            if (vm.newWaste.gsSampleRef != null || vm.newWaste.gbPromtSampRef ||
                vm.newWaste.gsManuOrderNo != null || vm.newWaste.gbPromtManuOrder ||
                vm.newWaste.gsLotNo != null || vm.newWaste.gbPromtLot ||
                vm.newWaste.gsProjectRef != null || vm.newWaste.gbPromtProjRef)
            {
                Children.Add(new CreateWasteMorePage(ref vm));
            }
        }


        protected override void OnAppearing()
        {
            base.OnAppearing();
            if (Device.RuntimePlatform == "Android")
            {
                // With Resize, the on-screen keyboard shrinks the layout instead of panning it, so
                // lower fields on the tabs stay reachable. OnDisappearing restores Pan for other
                // pages.
                Xamarin.Forms.Application.Current.On<Android>().UseWindowSoftInputModeAdjust(WindowSoftInputModeAdjust.Resize);
            }
            UpdatePage();
        }

        protected override void OnDisappearing()
        {
            base.OnDisappearing();
            if (Device.RuntimePlatform == "Android")
            {
                Xamarin.Forms.Application.Current.On<Android>().UseWindowSoftInputModeAdjust(WindowSoftInputModeAdjust.Pan);
            }
        }

        void UpdatePage()
        {
            bool forceRefresh = false;

            // forceRefresh is always false here, so LoadAllCommand runs only when vm, WasteCodes
            // or its count is missing or zero. A null vm or command skips the call.
            if ((vm?.WasteCodes?.Count ?? 0) == 0 || forceRefresh)
            {
                vm?.LoadAllCommand?.Execute(forceRefresh);
            }

        }

        async void createWaste()
        {
            // Prevents a second Done tap from starting another create while one is in progress.
            // Every return path below ends in the finally block, which clears IsBusy.
            if (vm.IsBusy)
                return;
            try
            {
                string s = "";
                vm.IsBusy = true;

                // Each check shows one alert and returns, so the user sees only the first failing
                // rule. A blank storage unit is accepted only when units are auto-created.
                if (String.IsNullOrWhiteSpace(vm.newWaste.storageUnit) && !vm.newWaste.gbParamFLAGAutoCreateStorageUnit)
                {
                    vm.IsBusy = false;
                    await DisplayAlert("", Localize.GetString("Storage_Unit_Required"), Localize.GetString("Ok"));
                    return;
                }

                // A unit that already has a shipped date cannot take more waste. The date is shown
                // as day, month name, year and 24-hour time.
                if (vm.newWaste.storageUnitObject != null)
                {
                    if (vm.newWaste.storageUnitObject.HZ_DateTimeShipped != null)
                    {
                        s = string.Format(Localize.GetString("Container_Shipped_On_X"), vm.StorageUnitObject.HZ_DateTimeShipped.Value.ToString("dd-MMM-yyyy  HH:mm"));
                        await this.DisplayAlert("", s, Localize.GetString("Ok"));
                        return;
                    }
                }

                // A unit that did not resolve to an object is allowed only when auto-creation or
                // "any unit ID" is enabled.
                if (vm.newWaste.storageUnitObject == null && !vm.newWaste.gbParamFLAGAutoCreateStorageUnit && !vm.newWaste.gbPARAM_AllowAnyUnitID)
                {
                    vm.IsBusy = false;
                    await DisplayAlert("", Localize.GetString("Storage_Unit_Required"), Localize.GetString("Ok"));
                    return;
                }

                if (vm.newWaste.gbParamFLAGAutoCreateStorageUnit && vm.newWaste.storageUnitType == null)
                {
                    vm.IsBusy = false;
                    await DisplayAlert("", Localize.GetString("Storage_Unit_Type_Required"), Localize.GetString("Ok"));
                    return;
                }

                // Together with the previous check, a null storageUnitType is rejected whatever
                // the auto-create flag is.
                if (!vm.newWaste.gbParamFLAGAutoCreateStorageUnit && vm.newWaste.storageUnitType == null)
                {
                    vm.IsBusy = false;
                    await DisplayAlert("", Localize.GetString("Storage_Unit_Type_Required"), Localize.GetString("Ok"));
                    return;
                }

                if (vm.newWaste.wasteCode == null)
                {
                    vm.IsBusy = false;
                    await DisplayAlert("", Localize.GetString("Profile_ID_Required"), Localize.GetString("Ok"));
                    return;
                }

                if (vm.newWaste.UOM == null)
                {
                    vm.IsBusy = false;
                    await DisplayAlert("", Localize.GetString("Unit_of_Measure_Required"), Localize.GetString("Ok"));
                    return;
                }

                if (vm.newWaste.storageUnitObject != null)
                {
                    // A unit whose contents are quantified cannot receive unquantified waste, and
                    // the next check blocks the reverse.
                    if ((vm.newWaste.QuantifiedStatusOfWasteInUnit == Enums.eUnitWasteQuantifiedStatus.Quantified) &&
                        vm.IsCreatingUnquantifiedWaste())
                    {
                        vm.IsBusy = false;
                        s = Localize.GetString("Operation_Cannot_Be_Performed") + Environment.NewLine + Environment.NewLine;
                        s += string.Format(Localize.GetString("Unit_X_Is_Quantified_Cannot_Create_Unquantified"), vm.newWaste.storageUnitObject.HZ_Unit);
                        await this.DisplayAlert("", s, Localize.GetString("Ok"));
                        return;
                    }

                    if ((vm.newWaste.QuantifiedStatusOfWasteInUnit == Enums.eUnitWasteQuantifiedStatus.UnQuantified) &&
                        !vm.IsCreatingUnquantifiedWaste())
                    {
                        vm.IsBusy = false;
                        s = Localize.GetString("Operation_Cannot_Be_Performed") + Environment.NewLine + Environment.NewLine;
                        s += string.Format(Localize.GetString("Unit_X_Is_Unquantified_Cannot_Create_Quantified"), vm.newWaste.storageUnitObject.HZ_Unit);
                        await this.DisplayAlert("", s, Localize.GetString("Ok"));
                        return;
                    }
                }

                // Zero or negative quantities are rejected. The message rounds to two places away
                // from zero, so -0.005 shows as -0.01. The suffix is "%" for unquantified waste
                // and the lower-cased unit of measure otherwise.
                if (vm.newWaste.QtyToTransact <= (decimal)0)
                {
                    vm.IsBusy = false;

                    if (vm.IsCreatingUnquantifiedWaste())
                    {
                        s = string.Format(Localize.GetString("Weight_Volume_To_Transact_Must_Be_Greater_Than_0_Value_Is_X"), Math.Round
                        (vm.newWaste.QtyToTransact, 2, MidpointRounding.AwayFromZero).ToString().Trim() + " %");
                    }
                    else
                    {
                        s = string.Format(Localize.GetString("Weight_Volume_To_Transact_Must_Be_Greater_Than_0_Value_Is_X"), Math.Round
                        (vm.newWaste.QtyToTransact, 2, MidpointRounding.AwayFromZero).ToString().Trim() + " " + vm.newWaste.UOM.HZ_UOM.ToString().ToLower());
                    }
                    await this.DisplayAlert("", s, Localize.GetString("Ok"));
                    return;
                }

                // The confirmation names the quantity, "%" or the unit of measure, and the profile
                // as "description (waste code)".
                if (vm.IsCreatingUnquantifiedWaste())
                {
                    s = string.Format(Localize.GetString("Creating_X_of_Y_UOM_of_Z_Waste"), vm.newWaste.QtyToTransact, "%",
                   vm.newWaste.wasteCode.HZ_Description + " (" + vm.newWaste.wasteCode.HZ_Waste + ")") + Environment.NewLine + Environment.NewLine;
                }
                else //normal quantified
                {
                    s = string.Format(Localize.GetString("Creating_X_of_Y_UOM_of_Z_Waste"), vm.newWaste.QtyToTransact,
                        vm.newWaste.UOM.HZ_UOM.ToLower(), vm.newWaste.wasteCode.HZ_Description + " (" + vm.newWaste.wasteCode.HZ_Waste + ")") + Environment.NewLine + Environment.NewLine;

                }

                Boolean ans = await DisplayAlert("", s + " " + Localize.GetString("Proceed") + "?", Localize.GetString("Yes"), Localize.GetString("No"));
                // Answering No stops here, before any record is created.
                if (!ans)
                {

                    await DisplayAlert("", Localize.GetString("Operation_aborted"), Localize.GetString("Ok"));
                    return;
                }

                // This check runs only after the user has confirmed, so a missing required
                // container type is reported after the confirmation prompt.
                if (vm.newWaste.gbContTypeTrckdItemREQ && vm.newWaste.containerType == null)
                {
                    vm.IsBusy = false;
                    await DisplayAlert("", Localize.GetString("Container_Type_Required"), Localize.GetString("Ok"));
                    return;
                }

                // When the compliance date picker is not offered, ComplianceDate is cleared unless
                // the existing unit already has a compliance date, in which case the value already
                // held is left as it is.
                if (vm.DisplayComplianceDatePicker() == false) //So dont bother populating scheduled complianced date
                {
                    if (vm.newWaste.storageUnitObject != null)
                    {
                        if (vm.newWaste.storageUnitObject.HZ_DateTimeCompliance != null)
                        {
                            //Compliance date already there, no need to populate
                        }
                        else
                        {
                            vm.newWaste.ComplianceDate = null;
                        }

                    } else
                    {
                        vm.newWaste.ComplianceDate = null;
                    }

                    
                }

                try
                {
                    // The position is requested with a one-second timeout. Any failure is
                    // swallowed and GPS keeps its earlier value, so creation never depends on
                    // location.
                    Plugin.Geolocator.Abstractions.Position position = await
                    Globals.location.GetPositionAsync(TimeSpan.FromMilliseconds(1000));
                    vm.newWaste.GPS = position.Latitude + "," + position.Longitude;
                }
                catch (Exception) { }

                Boolean successful = false;
                // A message with Type 0 marks success and carries the unit and tracking IDs used
                // for label printing.
                List<Msg_Action> AllMessages = await vm.CreateRecord();

                string StorageUnit = "";
                string TrackingID = "";

                if (AllMessages.Count > 0)
                    foreach (Msg_Action m in AllMessages)
                    {
                        if (m.Type == 0)
                        {
                            StorageUnit = m.UnitIDs;
                            TrackingID = m.TrackingIDs;
                            successful = true;
                        }

                        // Once a Type 0 message has been seen, successful stays true, so later
                        // messages also get the printer reminder. For example, messages [Type 0,
                        // Type 1] with a printer configured both show it.
                        if (successful && Device.RuntimePlatform != "iOS")
                        {
                            if ((vm.newWaste.StorageUnitPrinter != null && vm.newWaste.NumberOfUnitLabels > 0) ||
                                   (vm.newWaste.TrackingidPrinter != null && vm.newWaste.NumberOfTrackingIDLabels > 0))
                            {
                                await this.DisplayAlert("", String.Format(m.Message + "\n\n" + Localize.GetString("Now_going_to_print_labels_so_ensure_printer_is_powered_on")),
                                Localize.GetString("Ok"));
                            }
                            else
                            {
                                await this.DisplayAlert("", m.Message, Localize.GetString("Ok"));
                            }
                        }
                        else
                        {
                            await this.DisplayAlert("", m.Message, Localize.GetString("Ok"));
                        }



                        // The short pause separates consecutive alerts.
                        await Task.Delay(100);
                    }

                if (successful == true)
                {
                    vm.UserComment = null;

                    if (Device.RuntimePlatform != "iOS")
                    {
                        if ((vm.newWaste.StorageUnitPrinter != null && vm.newWaste.NumberOfUnitLabels > 0) ||
                         (vm.newWaste.TrackingidPrinter != null && vm.newWaste.NumberOfTrackingIDLabels > 0))
                        {
                            Boolean PrintSuccess = true;
                            // Despite its name, PrintSuccess means "print again". It is set true
                            // only when printing fails and the user chooses Retry, and false on a
                            // Type 0 result, which ends the loop.
                            do
                            {


                                Msg_Action pm = await vm.PrintLabels(StorageUnit, TrackingID);
                                //Print may have failed, let user retry
                                if (pm.Type != 0)
                                {
                                    PrintSuccess = await DisplayAlert("", pm.Message + "\n\n" + Localize.GetString("Retry") + "?",
                                        Localize.GetString("Yes"), Localize.GetString("No"));
                                }
                                else
                                {
                                    PrintSuccess = false;
                                }
                                await Task.Delay(100);
                            }
                            while (PrintSuccess == true);
                        }
                    }

                    vm.SyncCreated();

                    if (vm.AutoGenStorageUnit)
                    {
                        vm.DefaultTheTotalOrAdditionalWeightForAnEmptyUnit();
                    }
                    else
                    {
                        vm.WasteQtyAdditional = (decimal)0;
                        vm.WasteQtyTotal = (decimal)0;
                    }

                    // Returns the user to the first tab to start the next record.
                    CurrentPage = this.Children[0];

                }

            }
            catch (Exception ex)
            {
                // Any exception shows the localized error text followed by the exception message,
                // and finally still clears IsBusy.
                await DisplayAlert("", Localize.GetString("An_Error_has_occured") + "\n" + ex.Message, Localize.GetString("Ok"));
            }
            finally
            {
                vm.IsBusy = false;
            }
        }
    }

}
