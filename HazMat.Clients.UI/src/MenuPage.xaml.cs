/*
 * Code-behind for a menu screen that lists HazMat menu options from MenuViewModel and acts on
 * taps. A type "0" option pushes a nested MenuPage, and a type "1" option launches an applet.
 * Launching an applet can pass through a disclaimer prompt and a maximum-time-since-sync gate,
 * then a switch on the upper-cased applet name. Each case runs a fixed series of conditional store
 * syncs and pushes the matching page, using parameter rows read from the applet-details store.
 * Each time the page appears it checks that a site and zone are set and can auto-launch the HZ1003
 * applet. A forced log-off message clears the signed-in state and swaps the app's main page for
 * the login page.
 */
using System;
using HazMat.Clients.Portable;
using HazMat.Utils.Interfaces;
using Xamarin.Forms;
using HazMat.DataStore.Abstractions;
using HazMat.Utils.Helpers;
using System.Linq;
using System.Collections.Generic;
using HazMat.DataObjects;
using System.Threading.Tasks;

namespace HazMat.Clients.UI.Pages.HazMat
{
    public partial class MenuPage : ContentPage
    {

        /// <summary>
        /// Built in the parameterless constructor with this page's Navigation; it holds the busy
        /// flag and menu options. Only the menuName constructor assigns it as BindingContext.
        /// </summary>
        MenuViewModel vm;

        /// <summary>
        /// Resolved once per page through DependencyService; it supplies the applet-details store
        /// read by getAppParams and every store the Sync helpers push.
        /// </summary>
        IStoreManager StoreManager = DependencyService.Get<IStoreManager>();

        /// <summary>
        /// Each Sync helper asks this service whether the active connection is cellular before it
        /// decides to sync.
        /// </summary>
        IConnection connectionTypes = DependencyService.Get<IConnection>();

        /// <summary>
        /// Builds the view model, toolbar item and message subscriptions; MenuPage(string) chains
        /// to it before binding.
        /// </summary>
        public MenuPage()
        {
            InitializeComponent();

			vm = new MenuViewModel(Navigation);

                // Device.OnPlatform takes its values in iOS, Android, Windows order, so separators
                // are hidden on iOS and left at the default elsewhere.
                AppList.SeparatorVisibility = Device.OnPlatform(SeparatorVisibility.None, SeparatorVisibility.Default, SeparatorVisibility.Default);
         
      // The Options item pushes OptionsPage onto this page's own navigation stack, so Back returns
      // to this menu.
      var menuItemSettings = new ToolbarItem
            {
                Text = Localize.GetString("Options"),
                Icon = "user.png",
                Command = new Command(() => Navigation.PushAsync(new OptionsPage()))
            };

            MessagingCenter.Subscribe<string>(this, "Toggle", (args) => {
            });

            // Every MenuPage instance subscribes here, including nested ones pushed for type "0"
            // menus, so each live instance reacts to this message.
            MessagingCenter.Subscribe<Application,int>(this, "MenuPage_ForceLogOff", MenuPage_ForceLogOff);



            ToolbarItems.Add(menuItemSettings);
            IsBusy = false;
 
        }

        /// <summary>
        /// The int sent with the message is not read; any ForceLogOff message, whatever its value,
        /// signs out.
        /// </summary>
        private void MenuPage_ForceLogOff(Application App, int action)
        {

            signOut();

        }



        /// <summary>
        /// Used for nested menus: it records the menu name on the view model before binding, so the
        /// view model holds the name when OnAppearing reloads the options.
        /// </summary>
        public MenuPage(string menuName) : this()
        {
            vm.InitialMenu = menuName;
            BindingContext = vm;
        }

        /// <summary>
        /// Returning true cancels the default back handling at once; the exit question then runs
        /// later on the main thread.
        /// </summary>
        protected override bool OnBackButtonPressed()
        {

            Device.BeginInvokeOnMainThread(async () =>
            {
                bool answer = await DisplayAlert("", "Are you sure you want to exit HazMat?", "Yes", "No");

                if (answer)
                {
					var closeApp = DependencyService.Get<ICloseApplication>();
					// DependencyService.Get returns null when no platform implementation is
					// registered, and the null-conditional call then does nothing, so the app
					// stays open.
					closeApp?.closeApplication();

                }
            });
            return true;
        }

        /// <summary>
        /// Turns off the stored auto sign-in flag and drops the global user. It then replaces the
        /// whole main page with a new NavigationPage rooted at the login page, which discards this
        /// menu's navigation stack.
        /// </summary>
        private void signOut()
        {
			Settings.AutoSignIn = false;
			Globals.user = null;

            //Go to Login
            Application.Current.MainPage = new NavigationPage(new HazMatLoginPage());


            return;
        }


        /// <summary>
        /// Runs on every appearance, including a return from a pushed applet page or nested menu,
        /// so the busy reset, site/zone check and menu reload repeat each time.
        /// </summary>
        protected override void OnAppearing()
        {
            base.OnAppearing();

            if (vm != null)
            {
                vm.IsBusy = false;

                //Check if user has selected the site and zones
                CheckIfSiteZoneIsSet();


                // CheckIfSiteZoneIsSet is async void and not awaited, so this reload starts while
                // the site/zone check may still be running.
                vm.LoadMenuOptionsCommand.Execute(false);
            }


        }


        /// <summary>
        /// The cast assumes every list item is a HazMatMenuOption; any other item type throws
        /// InvalidCastException here, outside the try in ProcessMenuItemClick.
        /// </summary>
        public void OnMenuItemClick(object s, ItemTappedEventArgs e)
        {
            var typedItem = (HazMatMenuOption)e.Item;
            ProcessMenuItemClick(typedItem);

        }

        /// <summary>
        /// Looks up the full option by menu name in vm.MenuOptions and navigates to it. Any
        /// exception from the lookup, the syncs or the page pushes is shown as an alert instead of
        /// escaping the async void method.
        /// </summary>
        private async void ProcessMenuItemClick(HazMatMenuOption option)
        {
            // Detaching the tap handler while navigation is in flight means a second tap on the
            // list cannot start another navigation. It is reattached once NavigateTo
            // completes or throws.
            AppList.ItemTapped -= OnMenuItemClick;

            try
            {
                vm.IsBusy = true;


                //Get the option based on menu name
                var selectedOption = vm.MenuOptions.findOption(option.HZ_MenuName);

                //Navigate to the selected page
                await NavigateTo(selectedOption);
            }
            catch (Exception ex)
            {
                await DisplayAlert("", ex.Message, Localize.GetString("Ok"));
            }
            finally
            {
                // NavigateTo also sets IsBusy, but resetting it here also clears it when
                // NavigateTo throws before its own reset runs.
                vm.IsBusy = false;
                AppList.ItemTapped += OnMenuItemClick;
            }
        }


        /// <summary>
        /// Clearing SelectedItem stops the tapped row staying highlighted. Clearing it raises
        /// ItemSelected again with a null item, and the null check makes that second call do
        /// nothing.
        /// </summary>
        public void OnMenuItemSelected(object s, EventArgs e)
        {
            ListView lstApplication = (ListView)s;

            if (lstApplication.SelectedItem!=null)
            {
                lstApplication.SelectedItem = null;
            }
        }

        /// <summary>
        /// Menu type "0" opens a sub-menu named after the option, and "1" launches an applet. Any
        /// other value does nothing except toggle the busy flag. It returns true on every path that
        /// does not throw.
        /// </summary>
        private async Task<bool> NavigateTo(HazMatMenuOption option)
        {
            vm.IsBusy = true;

            //Check whether to open a page or to open an applet
            if (option.HZ_MenuType == "0")
            {
                await Navigation.PushAsync(new MenuPage(option.HZ_MenuName));
            }
            else if (option.HZ_MenuType == "1")
            {
                await LaunchApp(option);

            }

            vm.IsBusy = false;
            return true;
        }

        /// <summary>
        /// Shows an alert naming the CommandParameter of the context action that raised it.
        /// </summary>
        public void OnMore(object sender, EventArgs e)
        {
            var menu = (MenuItem)sender;
            DisplayAlert("More Context Action", menu.CommandParameter + " more context action", "OK");
        }

        /// <summary>
        /// If the view model reports that no site and zone are set, it looks up menu option
        /// "HZ1003", which the LaunchApp switch maps to SetZonePage. Because OnAppearing fires
        /// again when that page closes, the check repeats until a site and zone are set.
        /// </summary>
        private async void CheckIfSiteZoneIsSet()
        {
            if (await vm.CheckIfSiteZoneIsSetAsync() == false)
            {

                //Launch Set Site Zones Applet
                var option = await vm.GetMenuOptionAsync("HZ1003");

                //Check if user has the applet available
                if (option == null)
                {
                    // The user has no HZ1003 option in their menus, so they get only a prompt and
                    // no page opens.
                    await DisplayAlert("", "Please Set Site and Zone", "Ok");
                    return;
                }

                // This launch goes through the same sync-age gate in LaunchApp as a tapped applet.
                LaunchApp(option);
            }



        }


        /// <summary>
        /// Checks the disclaimer and the time since the last sync, then dispatches on the applet
        /// name. It returns true in every case, including a cancel or a block, so callers cannot
        /// tell whether a page opened.
        /// </summary>
        private async Task<bool> LaunchApp(HazMatMenuOption option)

        {
            string sAppletName = option.HZ_AppletName;
            string sDisplayName = option.HZ_MenuName;
            // Starts true so that only the two disclaimer applets can be cancelled here.
            var Continue = true;
            //If this is the loading applet, show disclaimer and ask user whether to continue.
            if (sAppletName == "HZ1046" || sAppletName == "HZ1047")
            {
                var sDisclaimerText = @"In no event shall FENDELIO Technologies Inc or FENDELIO Technologies Ltd (FENDELIO) be liable to any party for direct, indirect, special, incidental, or consequential damages, including lost profits, arising out of the use of this software and its documentation, even if FENDELIO has been advised of the possibility of such damage. FENDELIO specifically disclaims any warranties, including, but not limited to, the implied warranties of merchantability and fitness for a particular purpose. The software and accompanying documentation, if any, provided hereunder is provided ""as is"". ";
                // DisplayAlert with two buttons returns true for "Yes"; "No" leads to the early
                // return below without navigating.
                Continue = await DisplayAlert("Continue?", sDisclaimerText, "Yes", "No");
            }

            if (!Continue) { return true; }


			// The gate applies only when a limit is set and positive; null, zero or a negative
			// value skips it.
			if (Globals.MaxMinsWithoutSync.HasValue)
            {
				if (Globals.MaxMinsWithoutSync.Value>0)
				{
					// The cast truncates to whole minutes. With a limit of 60, a last sync 75
					// minutes ago gives 75 > 60 and blocks the launch. A last sync 60.9 minutes
					// ago gives 60, which is not greater than 60, so the launch goes ahead.
					var spanLastSync = (int)(DateTime.Now.Subtract(Settings.LastSync).TotalMinutes);
					if(spanLastSync>Globals.MaxMinsWithoutSync.Value)
					{
						var message = Localize.GetString("Max_Duration_No_Sync_Exceeded");
						// The localized text receives a line break, the elapsed minutes and the
						// limit as format arguments 0, 1 and 2.
						message = string.Format(message, Environment.NewLine, spanLastSync, Globals.MaxMinsWithoutSync.Value);
						await DisplayAlert("", message, Localize.GetString("Ok"));
						//Don't proceed
						return true;
					}
				}

            }


			//Set BUSY while loading Applet Params
			vm.IsBusy = true;

			// Holds the label count parsed from the HZ1015 and HZ1022 parameters. TryParse sets it
			// to 0 when the value is missing or not numeric.
			var paramCnt = 0;
            // Upper-casing lets lower-case applet names match, and unknown names fall to the
            // default alert. Syncs run one after another, so an exception from any SyncAsync skips
            // the rest and the page push, and surfaces in ProcessMenuItemClick's alert.
            switch (sAppletName.ToUpper())
            {
                case "HZ1003":
                    // Parameters are loaded before the page is constructed, so the page gets its
                    // applet's detail rows at creation.
                    await Navigation.PushAsync(new SetZonePage(sDisplayName, await getAppParams(option)));

                    break;



                case "HZ1004":                    
                    // The unsupported-applet alert is not awaited, so the method returns true at
                    // once while the alert is shown.
                    displayAppNotFoundError(sAppletName);
                    break;


                case "HZ1005":
                    // Storage units, tracking ids and deleted rows are the standard sync trio that
                    // most data-entry applets below run before opening.
                    await SyncStorageUnit();
                    await SyncTrackingid();
                    await SyncDeletedRows();

                    await Navigation.PushAsync(new CreateWasteNavigationPage(sDisplayName, await getAppParams(option)));
                    break;

				case "HZ1006":
                    await SyncStorageUnit();
                    await SyncTrackingid();
                    await SyncDeletedRows();


                    await Navigation.PushAsync(new MoveWasteNavigationPage(sDisplayName, await getAppParams(option)));
                    break;

                case "HZ1007":
                    displayAppNotFoundError(sAppletName);
                    break;


				case "HZ1008":
                    await SyncStorageUnit();
                    await SyncTrackingid();
                    await SyncDeletedRows();


                    await Navigation.PushAsync(new CombineNavigationPage(sDisplayName, await getAppParams(option)));
                    break;


                case "HZ1009":
                    displayAppNotFoundError(sAppletName);
                    break;

                case "HZ1010":
                    displayAppNotFoundError(sAppletName);
                    break;

                case "HZ1011":                    
                    await SyncStorageUnit();
                    await SyncTrackingid();
                    await SyncDeletedRows();


                    await Navigation.PushAsync(new CleanUnitPage(sDisplayName, await getAppParams(option)));
                    break;
                case "HZ1012":
                    displayAppNotFoundError(sAppletName);
                    break;
                case "HZ1013":

                    displayAppNotFoundError(sAppletName);
                    break;

                case "HZ1014":
					
					await SyncStorageUnit();
                    await SyncTrackingid();
                    await SyncDeletedRows();


                    await Navigation.PushAsync(new SplitNavigationPage(sDisplayName, await getAppParams(option)));
                    break;
                case "HZ1015":
                    var appletparams = await getAppParams(option);
                    // Both sides are upper-cased and the stored name is trimmed, so a row named "
                    // NumOfLabels" still matches; FirstOrDefault gives null when no such row
                    // exists.
                    var Printparam = appletparams.Where(p => (p.HZ_ParamName.ToUpper().Trim() == "NUMOFLABELS".ToUpper())).FirstOrDefault();
                    paramCnt = 0;
                    // When the row is missing, the null-conditional chain passes null, TryParse
                    // fails and paramCnt stays 0.
                    int.TryParse(Printparam?.HZ_ParamValue.Trim(), out paramCnt);
                    // For example, a value of " 2 " parses to 2 and opens the navigation page on
                    // Android. iOS always gets the basic page, as does a count of 0 or an
                    // unparsable value.
                    if ((Device.RuntimePlatform != Device.iOS) && (paramCnt > 0))
                    {
                        await Navigation.PushAsync(new ReceiveNavigationPage(sDisplayName, appletparams));
                    }
                    else
                    {
                        await Navigation.PushAsync(new ReceiveBasicPage(sDisplayName, appletparams));
                    }


                    break;
                case "HZ1016":

                    displayAppNotFoundError(sAppletName);
                    break;
                case "HZ1017":
                    displayAppNotFoundError(sAppletName);
                    break;
				case "HZ1020":
					displayAppNotFoundError(sAppletName);
					break;
				case "HZ1021":
					displayAppNotFoundError(sAppletName);
					break;
				case "HZ1022":
                    appletparams = await getAppParams(option);
                    // Same lookup as HZ1015 but for the NoOfLabelsRequired row. Here the
                    // parameters are read before the syncs run, and the count is parsed after
                    // them.
                    Printparam = appletparams.Where(p => (p.HZ_ParamName.ToUpper().Trim() == "NoOfLabelsRequired".ToUpper())).FirstOrDefault();
                    paramCnt = 0;
                    await SyncStorageUnit();
                    await SyncTrackingid();
                    await SyncDeletedRows();
                    int.TryParse(Printparam?.HZ_ParamValue.Trim(), out paramCnt);

                    // The page choice follows the HZ1015 rule: a positive count off iOS opens the
                    // navigation page, and anything else opens the basic page.
                    if ((Device.RuntimePlatform != Device.iOS) && (paramCnt > 0))
                    {
                        await Navigation.PushAsync(new NewUnitNavigationPage(sDisplayName, appletparams));
					}
                    else
                    {

                        await Navigation.PushAsync(new NewUnitBasicPage(sDisplayName, appletparams));

                    }
                    break;
                case "HZ1024":
                    displayAppNotFoundError(sAppletName);
                    break;
                case "HZ1027":
                    displayAppNotFoundError(sAppletName);
                    break;

                case "HZ1028":
                    await SyncStorageUnit();
                    await SyncTrackingid();
                    await SyncDeletedRows();


                    await Navigation.PushAsync(new ReclassifyWasteNavigationPage(sDisplayName, await getAppParams(option)));


                    break;


                case "HZ1029":

                    await SyncStorageUnit();
                    await SyncTrackingid();
                    await SyncDeletedRows();


                    await Navigation.PushAsync(new QuantifyNavigationPage(sDisplayName, await getAppParams(option)));
                    break;
                case "HZ1029_V":

                    displayAppNotFoundError(sAppletName);

                    break;
                case "HZ1029_CV30":

                    displayAppNotFoundError(sAppletName);
                    break;
                case "HZ1030":
                    await SyncStorageUnit();
                    await SyncTrackingid();
                    await SyncDeletedRows();


                    await Navigation.PushAsync(new RePrintLabelPage(sDisplayName, await getAppParams(option)));
                    break;
                case "HZ1034":

                    // HZ1034 opens no page; it only runs the view model's forced refresh.
                    await vm.ExecuteForceRefreshCommandAsync();
                    break;

                case "HZ1037":
                    await SyncStorageUnit();
                    await SyncTrackingid();
                    await SyncDeletedRows();

                    await Navigation.PushAsync(new ExitSignNavigationPage(sDisplayName, await getAppParams(option)));
                    break;

                case "HZ1038":
                    await SyncStorageUnit();
                    await SyncTrackingid();
                    await SyncDeletedRows();
                    await Navigation.PushAsync(new IdentifyWasteNavigationPage(sDisplayName, await getAppParams(option)));
                    break;
                case "HZ1039":
                    displayAppNotFoundError(sAppletName);
                    break;

                case "HZ1040":
                    // The shipment applets sync shipping ids first, then the standard trio.
                    await SyncShippingIDs();
                    await SyncStorageUnit();
                    await SyncTrackingid();
                    await SyncDeletedRows();
                    await Navigation.PushAsync(new AddShipmentNavigationPage(sDisplayName, await getAppParams(option)));
                    break;
                case "HZ1041":
                    await SyncShippingIDs();
                    await SyncStorageUnit();
                    await SyncTrackingid();
                    await SyncDeletedRows();
                    await Navigation.PushAsync(new RemoveShipmentNavigationPage(sDisplayName, await getAppParams(option)));
                    break;
				case "HZ1042":
                    displayAppNotFoundError(sAppletName);
                    break;
                case "HZ1044":
                    displayAppNotFoundError(sAppletName);
                    break;
                case "HZ1045":
                    displayAppNotFoundError(sAppletName);
                    break;
                case "HZ1046":
                    displayAppNotFoundError(sAppletName);
                    break;
                case "HZ1047":
                    displayAppNotFoundError(sAppletName);
                    break;
                case "HZ1048":
                    displayAppNotFoundError(sAppletName);
                    break;
                case "HZ1049":

                    await SyncStorageUnit();
                    await SyncTrackingid();
                    await SyncDeletedRows();


                    await Navigation.PushAsync(new OverpackNavigationPage(sDisplayName, await getAppParams(option)));
                    break;

                case "HZTESTW":
                    displayAppNotFoundError(sAppletName);
                    break;
                case "HZVEOLIA_REC":
                    displayAppNotFoundError(sAppletName);
                    break;
                case "HZVEOLIA_MOVE":
                    displayAppNotFoundError(sAppletName);
                    break;
                case "HZVEOLIA_COMBINE":
                    displayAppNotFoundError(sAppletName);
                    break;
                case "HZVEOLIA_SHRED":
                    displayAppNotFoundError(sAppletName);
                    break;
                case "HZVEOLIA_CREATESHIP":
                    displayAppNotFoundError(sAppletName);

                    break;
                case "HZVEOLIA_ADDSHIP":
                    displayAppNotFoundError(sAppletName);
                    break;
                case "HZVEOLIA_REMOVESHIP":
                    displayAppNotFoundError(sAppletName);
                    break;
                case "HZVEOLIA_CLOSESHIP":
                    displayAppNotFoundError(sAppletName);
                    break;
                case "HZVEOLIA_INQ1":
                    displayAppNotFoundError(sAppletName);
                    break;
                case "HZVEOLIA_INQ2":
                    displayAppNotFoundError(sAppletName);
                    break;
                case "HZVEOLIA_REPRINT":
                    displayAppNotFoundError(sAppletName);
                    break;
                case "WEIGH":
                    displayAppNotFoundError(sAppletName);
                    break;
                case "CYCLECOUNT":
                    // Cycle count syncs its own header and detail stores before the standard trio.
                    await SyncCycleCount();
                    await SyncStorageUnit();
                    await SyncTrackingid();
                    await SyncDeletedRows();


                    await Navigation.PushAsync(new CycleCountNavigationPage(sDisplayName, await getAppParams(option)));
                    break;
                case "TORMEFEN_RECEIVE":
                    displayAppNotFoundError(sAppletName);
                    break;
                case "TORMEFEN_LOADINVENTORY":
                    displayAppNotFoundError(sAppletName);
                    break;
                case "SETDISPOSALROUTE":
                    // Disposal routing needs only batch info to be synced, not the standard trio.
                    await SyncBatchInfo();
                    await Navigation.PushAsync(new AssignDisposalRouteByBatchBasicPage(sDisplayName, await getAppParams(option)));
                    break;
                case "DISPOSE":
                    // Parameters are read before the syncs; this case adds a campaign sync between
                    // tracking ids and deleted rows.
                    appletparams = await getAppParams(option);
                    await SyncStorageUnit();
                    await SyncTrackingid();
                    await SyncCampaigns();
                    await SyncDeletedRows();


                    // A BASICMODE value of "yes" in any case, with surrounding spaces trimmed,
                    // opens the basic page. A missing row yields null, which is not equal to
                    // "YES", so the navigation page opens.
                    if (appletparams.Where(p => (p.HZ_ParamName.ToUpper().Trim() == "BASICMODE".ToUpper())).FirstOrDefault()
                        ?.HZ_ParamValue.ToUpper().Trim() == "YES")
                    {
                        await Navigation.PushAsync(new DisposeWasteBasicPage(sDisplayName, appletparams));
                    }
                    else
                    {
                        await Navigation.PushAsync(new DisposeWasteNavigationPage(sDisplayName, appletparams));
                    }
												
                    break;
                case "WORKINSTRUCTIONS":
                    displayAppNotFoundError(sAppletName);
                    break;

                case "DISPOSALCOMMENT":
                    displayAppNotFoundError(sAppletName);
					break;


				case "SELRIZA_INSPECTZONE":
                    await SyncStorageUnit();
                    await SyncTrackingid();
                    await SyncDeletedRows();


                    await Navigation.PushAsync(new InspectZoneNavigationPage(sDisplayName, await getAppParams(option)));
                    break;
                case "PENDING_UNITS":

                    // Pending units syncs the pending and rejected unit stores, then deleted rows,
                    // without the storage unit and tracking id syncs.
                    await SyncUnitPending();
                    await SyncDeletedRows();
                    await Navigation.PushAsync(new PendingUnitsBasicPage(sDisplayName, await getAppParams(option)));
                    break;
                case "INTERSITE_ACCEPTANCE":
                    await SyncStorageUnit();
                    // Intersite acceptance syncs shipping ids in place of tracking ids.
                    await SyncShippingIDs();
                    await SyncDeletedRows();
                    await Navigation.PushAsync(new IntersiteWasteAcceptanceNavigationPage(sDisplayName, await getAppParams(option)));
                    break;
				case "MOVE_AND_WEIGH":
					await SyncStorageUnit();
					await SyncTrackingid();
					await SyncDeletedRows();
					await Navigation.PushAsync(new MoveAndWeighNavigationPage(sDisplayName, await getAppParams(option)));
					break;
				case "CREATEBATCH":
					// Batch creation opens with no sync at all.
					await Navigation.PushAsync(new CreateBatchNavigationPage(sDisplayName, await getAppParams(option)));
					break;
				case "ADDTOBATCH":
					await SyncBatchInfo();
					await Navigation.PushAsync(new AddToBatchBasicPage(sDisplayName, await getAppParams(option)));
					break;
				default:
                    displayAppNotFoundError(sAppletName);
                    break;


            }


            
            // Every path through the switch ends here with true, whether it pushed a page, showed
            // an alert or refreshed.
            return true;
        }

        /// <summary>
        /// Reads detail rows keyed by the option's parent menu name and menu name. The explicit
        /// cast requires the store to return a List at runtime; any other collection type throws
        /// InvalidCastException.
        /// </summary>
        private async Task<List<HZP_MobileMenusAppletDetails>> getAppParams(HazMatMenuOption option)
        {
            return (List<HZP_MobileMenusAppletDetails>)await StoreManager.MobileMenusAppletDetailsStore.GetMobileMenusAppletDetailsByApp(false, option.HZ_ParentMenuName, option.HZ_MenuName);
        }

        /// <summary>
        /// The connection test is equivalent to "not cellular, or cellular sync allowed". On Wi-Fi
        /// it always syncs, while on cellular with AllowSyncOnCellular_YN set to "N" it skips. The
        /// flags must be exactly "Y", so "y" counts as off. It returns true whether it synced or
        /// skipped.
        /// </summary>
        private async Task<bool> SyncStorageUnit()
        {
            if (Globals.AutoSyncAfterTrans_YN == "Y")
            {
                if ((Globals.AllowSyncOnCellular_YN == "Y" && connectionTypes.ActiveConnectionType() == ConnectionTypes.Cellular) || (connectionTypes.ActiveConnectionType() != ConnectionTypes.Cellular))
                {


                    await StoreManager.StorageUnitStore.SyncAsync();
                }
            }

            return true;

        }

        /// <summary>
        /// Same gate as SyncStorageUnit, applied to the tracking id store.
        /// </summary>
        private async Task<bool> SyncTrackingid()
        {
            if (Globals.AutoSyncAfterTrans_YN == "Y")
            {
                if ((Globals.AllowSyncOnCellular_YN == "Y" && connectionTypes.ActiveConnectionType() == ConnectionTypes.Cellular) || (connectionTypes.ActiveConnectionType() != ConnectionTypes.Cellular))
                {

                    await StoreManager.TrackingidStore.SyncAsync();
                }
            }

            return true;
        }

        /// <summary>
        /// Same gate, applied to the shipping id store used by the shipment and intersite cases.
        /// </summary>
        private async Task<bool> SyncShippingIDs()
        {
            if (Globals.AutoSyncAfterTrans_YN == "Y")
            {
                if ((Globals.AllowSyncOnCellular_YN == "Y" && connectionTypes.ActiveConnectionType() == ConnectionTypes.Cellular) || (connectionTypes.ActiveConnectionType() != ConnectionTypes.Cellular))
                {


                    await StoreManager.ShippingIDsStore.SyncAsync();
                }
            }

            return true;
        }

        /// <summary>
        /// Same gate; the header store finishes syncing before the detail store starts.
        /// </summary>
        private async Task<bool> SyncCycleCount()
        {
            if (Globals.AutoSyncAfterTrans_YN == "Y")
            {
                if ((Globals.AllowSyncOnCellular_YN == "Y" && connectionTypes.ActiveConnectionType() == ConnectionTypes.Cellular) || (connectionTypes.ActiveConnectionType() != ConnectionTypes.Cellular))
                {


                    await StoreManager.CycleCountHeaderStore.SyncAsync();
                    await StoreManager.CycleCountDetailStore.SyncAsync();
                }
            }

            return true;
        }

        /// <summary>
        /// Same gate; syncs pending units, then rejected units, one after the other.
        /// </summary>
        private async Task<bool> SyncUnitPending()
        {
            if (Globals.AutoSyncAfterTrans_YN == "Y")
            {
                if ((Globals.AllowSyncOnCellular_YN == "Y" && connectionTypes.ActiveConnectionType() == ConnectionTypes.Cellular) || (connectionTypes.ActiveConnectionType() != ConnectionTypes.Cellular))
                {


                    await StoreManager.StorageUnitPendingStore.SyncAsync();
                    await StoreManager.StorageUnitRejectedStore.SyncAsync();
                }
            }

            return true;
        }

		/// <summary>
		/// Same gate, applied to the batch info store used by the disposal-route and add-to-batch
		/// cases.
		/// </summary>
		private async Task<bool> SyncBatchInfo()
		{
			if (Globals.AutoSyncAfterTrans_YN == "Y")
			{
				if ((Globals.AllowSyncOnCellular_YN == "Y" && connectionTypes.ActiveConnectionType() == ConnectionTypes.Cellular) || (connectionTypes.ActiveConnectionType() != ConnectionTypes.Cellular))
				{
					await StoreManager.Batch_InfoStore.SyncAsync();
				}
			}

			return true;
		}

		/// <summary>
		/// Same gate; most applet cases call this last in their sync sequence.
		/// </summary>
		private async Task<bool> SyncDeletedRows()
		{
			if (Globals.AutoSyncAfterTrans_YN == "Y")
			{
				if ((Globals.AllowSyncOnCellular_YN == "Y" && connectionTypes.ActiveConnectionType() == ConnectionTypes.Cellular) || (connectionTypes.ActiveConnectionType() != ConnectionTypes.Cellular))
				{
					await StoreManager.DeletedRowsStore.SyncAsync();
				}
			}

			return true;
		}

        /// <summary>
        /// Same gate, applied to the campaign store; only the DISPOSE case calls it.
        /// </summary>
        private async Task<bool> SyncCampaigns()
        {
            if (Globals.AutoSyncAfterTrans_YN == "Y")
            {
                if ((Globals.AllowSyncOnCellular_YN == "Y" && connectionTypes.ActiveConnectionType() == ConnectionTypes.Cellular) || (connectionTypes.ActiveConnectionType() != ConnectionTypes.Cellular))
                {


                    await StoreManager.CampaignsStore.SyncAsync();
                }
            }

            return true;
        }



        /// <summary>
        /// Formats the localized unsupported-applet text with the applet name as argument 0 and a
        /// fixed release string as argument 1. The alert is not awaited, so the caller continues
        /// while it is shown.
        /// </summary>
        private void displayAppNotFoundError(string app)
        {
            var msg = string.Format(Localize.GetString("This_version_X_of_HazMat_doesnt_support_the_applet_Y_Ensure_that_it_is_an_HazMat_applet_and_that_you_are_on_the_latest_release"), app, "2.1.920");
            DisplayAlert(Localize.GetString("Error_")
                                              , msg, Localize.GetString("Ok"));

        }

    }
}
