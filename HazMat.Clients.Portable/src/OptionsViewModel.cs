/*
 * Backs the options screen. It shows the signed-in user's name, site, zone, version and last-sync
 * time, builds a two-entry menu for sync and sign out, and runs a full data refresh. A refresh
 * runs ExecuteForceRefreshCommandAsync, then Sync, which asks each StoreManager store to sync in a
 * fixed order and updates a percentage after each step. Sync then calls SyncUserInfo, which pulls
 * the user's profile from the server and checks clock drift. State is shared through the static
 * Globals.user record, which the label getters and the server call both read and write, and
 * through IsBusy, which makes ExecuteLoadMenuOptionsAsync skip its work while a refresh is
 * running.
 */
using MvvmHelpers;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Windows.Input;
using HazMat.DataObjects;
using System.IO;
using System.Threading.Tasks;
using Xamarin.Forms;
using HazMat.DataStore.Abstractions;
using HazMat.Utils.Helpers;
using System.Net;
using System.Net.Http;
using Newtonsoft.Json;
using Plugin.DeviceInfo;

namespace HazMat.Clients.Portable
{
	/// <summary>
	/// View model for the options page; the page's INavigation is handed straight to ViewModelBase.
	/// </summary>
	public class OptionsViewModel : ViewModelBase
	{

        /// <summary>
        /// Get-only, so the collection instance never changes and bindings stay attached; its
        /// contents are swapped by ReplaceRange in ExecuteLoadMenuOptionsAsync.
        /// </summary>
        public ObservableRangeCollection<HazMatMenuOption> MenuOptions { get; } = new ObservableRangeCollection<HazMatMenuOption>();
        /// <summary>
        /// Last computed sync progress, 0 to 100, written only through the syncPercent property.
        /// </summary>
        int syncPercentvalue;
        string locationInfo;
        string _SiteInfo;
        string _ZoneInfo;
        /// <summary>
        /// Set by SyncUserInfo when device and server clocks differ by more than 10 minutes, and
        /// reset to false at the start of each such call.
        /// </summary>
        bool _forceLogOff;

        /// <summary>
        /// Set to 45 minutes past the current UTC time at construction, and again after the site
        /// and zone lookups in ExecuteLoadMenuOptionsAsync complete.
        /// </summary>
        public DateTime NextForceRefresh { get; set; }

        public OptionsViewModel (INavigation navigation) : base(navigation)
		{
            NextForceRefresh = DateTime.UtcNow.AddMinutes(45);
        }

        /// <summary>
        /// The setter raises the change for "SyncPercent", not for its own name, so the localized
        /// text label bound to SyncPercent re-reads the new number.
        /// </summary>
        public int syncPercent
        {
            get { return syncPercentvalue; }
            set { syncPercentvalue = value; OnPropertyChanged ("SyncPercent"); }
        }

        /// <summary>
        /// Composed on every read: a value of 50 gives the localized word for syncing followed by
        /// ": 50%".
        /// </summary>
        public string SyncPercent { get { return Localize.GetString("Syncing") + ": " + syncPercent + "%"; } }

		/// <summary>
		/// Read straight from Globals.user with no change notification, so a changed user shows
		/// only when the binding reads again.
		/// </summary>
		public string FullName { get { return Globals.user.HZ_User + " - " + Globals.user.HZ_FullName; } }

        public string LocationInfo
        {
            get { return locationInfo; }
            set { locationInfo = value;
                OnPropertyChanged("LocationInfo");
            }
        }

        public string SiteInfo
        {
            get { return _SiteInfo; }
            set
            {
                _SiteInfo = value;
                OnPropertyChanged("SiteInfo");
            }
        }

        public string ZoneInfo
        {
            get { return _ZoneInfo; }
            set
            {
                _ZoneInfo = value;
                OnPropertyChanged("ZoneInfo");
            }
        }

        /// <summary>
        /// The getter formats the stored Settings.LastSync as day, short month, two-digit year and
        /// 24-hour time. The setter ignores the assigned value: any assignment, such as "NEW" in
        /// ExecuteForceRefreshCommandAsync, stores the current local time and notifies the label.
        /// </summary>
        public string LastSync { get { return Localize.GetString("Last_Sync") + ": " + Settings.LastSync.ToString("dd MMM yy HH:mm"); } set { Settings.LastSync = DateTime.Now ; OnPropertyChanged("LastSync"); } }

        /// <summary>
        /// Same literal as the Version header sent in SyncUserInfo; changing one without the other
        /// makes the screen and the server see different versions.
        /// </summary>
        public string Version { get { return "2.1.920"; } }

        /// <summary>
        /// Read-only view of _forceLogOff, so callers can check after a refresh whether the clock
        /// check in SyncUserInfo asked for sign-out.
        /// </summary>
        public bool forceLogOff { get { return _forceLogOff; } }


        ICommand forceRefreshCommand;

        /// <summary>
        /// Created on first access and then reused, so every binding gets the same command
        /// instance.
        /// </summary>
        public ICommand ForceRefreshCommand =>
            forceRefreshCommand ?? (forceRefreshCommand = new Command(async () => await ExecuteForceRefreshCommandAsync()));

        /// <summary>
        /// Resets progress, marks the view model busy, runs the whole Sync and then records the
        /// sync time. The Sync result is not inspected, so LastSync is stamped whenever Sync
        /// completes without throwing.
        /// </summary>
        public async Task ExecuteForceRefreshCommandAsync()
        {
            syncPercent = 0;
            // While this is true, ExecuteLoadMenuOptionsAsync returns false at once without
            // touching the labels or the menu.
            IsBusy = true;
            await Sync();
            LastSync = "NEW";
            IsBusy = false;
        }

        ICommand loadMenuOptionsCommand;

        /// <summary>
        /// The command's bool parameter is passed through as the force argument.
        /// </summary>
        public ICommand LoadMenuOptionsCommand =>
            loadMenuOptionsCommand ?? (loadMenuOptionsCommand = new Command<bool>(async (f) => await ExecuteLoadMenuOptionsAsync(f)));

        /// <summary>
        /// Refreshes the site and zone labels and rebuilds the menu. It returns false with no
        /// changes when IsBusy is set, and true otherwise. If a lookup throws, the exception is
        /// swallowed, SiteInfo and ZoneInfo keep their previous text, and the menu is still
        /// rebuilt.
        /// </summary>
        async Task<bool> ExecuteLoadMenuOptionsAsync(bool force = false)
        {


            if (IsBusy)
                return false;
            try
            {

                // Each lookup can return several matches and only the first is used; an empty
                // result gives null, which selects the "N/A" text below.
                HZP_Site UserSite = (await StoreManager.SiteStore.GetSiteByString(Globals.user.HZ_Site)).FirstOrDefault();
                HZP_Zone Userzone = (await StoreManager.ZoneStore.GetZoneByString(Globals.user.HZ_Zone)).FirstOrDefault();
                if (UserSite != null)
                {
                    // For a site described as "Main Store", this yields the localized word for
                    // site plus ": Main Store".
                    SiteInfo = Localize.GetString("Site") + ": " + UserSite.HZ_Description;
                }
                else
                {
                    SiteInfo = Localize.GetString("Site") + ": N/A";
                }
                if (Userzone != null)
                { 
                    ZoneInfo = Localize.GetString("Zone") + ": " + Userzone.HZ_Description;
                }
                else
                {
                    ZoneInfo = Localize.GetString("Zone") + ": N/A";
                }
                // Moves the next forced-refresh time to 45 minutes from now, in UTC, and only when
                // both lookups succeeded.
                NextForceRefresh = DateTime.UtcNow.AddMinutes(45);
                IsBusy = true;
            }
            catch (Exception ex)
            {

            }
            finally { IsBusy = false; }


            // Built fresh on every call. HZ_AppletName values SYNC and SIGNOUT identify each entry
            // regardless of language, while HZ_MenuName carries the localized display text.
            var menu_options = new List<HazMatMenuOption>();
            menu_options.Add(new HazMatMenuOption() { HZ_IconName = "sync.png", HZ_MenuName = Localize.GetString("Sync"), HZ_AppletName = "SYNC" });
            menu_options.Add(new HazMatMenuOption() { HZ_IconName = "signout.png", HZ_MenuName = Localize.GetString("Sign_Out"), HZ_AppletName = "SIGNOUT" });

            IsBusy = false;
            // ReplaceRange swaps the whole contents, so repeated loads never duplicate entries.
            MenuOptions.ReplaceRange(menu_options);
           
            return true;
        }
        /// <summary>
        /// Runs each store's SyncAsync one after another in the written order. It stops at the
        /// first store that reports false and returns false, and progress then stays at the last
        /// step reached. When every store succeeds it awaits SyncUserInfo and returns true whatever
        /// that call returns, so callers read forceLogOff to learn the outcome of the clock check.
        /// </summary>
        public async Task<bool> Sync()
        {
            if (!(await StoreManager.Batch_InfoStore.SyncAsync()))
            {
                return false;
            }
            // The second argument is the divisor for progress, so step n shows n/66*100 truncated:
            // step 1 shows 1 and step 33 shows 50.
            calcPercent(1, 66); //calcPercent(task number, Number of total tasks)

            if (!(await StoreManager.Business_CardsStore.SyncAsync()))
            {
                return false;
            }

            calcPercent(2, 66);
            //Get Client next IDs
            if (!(await StoreManager.Client_NextIDsStore.SyncAsync()))
            {
                return false;
            }
            calcPercent(3, 66);
            //Get Restricted Locn HAZ
            if (!(await StoreManager.HZP_HAZ_Restricted_Locn_HazClass_XRefStore.SyncAsync()))
            {
                return false;
            }
            calcPercent(4, 66);
            //Get InstParams
            if (!(await StoreManager.InstParamsStore.SyncAsync()))
            {
                return false;
            }
            calcPercent(5, 66);
            //get Label Format Design
            if (!(await StoreManager.LabelFormatDesignStore.SyncAsync()))
            {
                return false;
            }
            calcPercent(6, 66);
            //get Mobile Menus Applet Details
            if (!(await StoreManager.MobileMenusAppletDetailsStore.SyncAsync()))
            {
                return false;
            }
            calcPercent(7, 66);
            //get Mobile Menus Applet Header
            if (!(await StoreManager.MobileMenusAppletHeaderStore.SyncAsync()))
            {
                return false;
            }
            calcPercent(8, 66);
            //Get Mobile Menus Header
            if (!(await StoreManager.MobileMenusHeaderStore.SyncAsync()))
            {
                return false;
            }

            calcPercent(9, 66);
            //Get Mobile Menus sub menu details
            if (!(await StoreManager.MobileMenusSubMenuDetailsStore.SyncAsync()))
            {
                return false;
            }
            calcPercent(10, 66);
            if (!(await StoreManager.PrinterStore.SyncAsync()))
            {
                return false;
            }
            calcPercent(11, 66);

            if (!(await StoreManager.ProjectStore.SyncAsync()))
            {
                return false;
            }

            calcPercent(12, 66);


            if (!(await StoreManager.ScaleStore.SyncAsync()))
            {
                return false;
            }
            calcPercent(13, 66);
            if (!(await StoreManager.SiteStore.SyncAsync()))
            {
                return false;
            }

            calcPercent(14, 66);
            if (!(await StoreManager.Storage_Unit_StatusStore.SyncAsync()))
            {
                return false;
            }
            calcPercent(15, 66);
            if (!(await StoreManager.StorageUnitTypeStore.SyncAsync()))
            {
                return false;
            }
            calcPercent(16, 66);
            if (!(await StoreManager.Storage_Unit_Waste_Category_XRefStore.SyncAsync()))
            {
                return false;
            }
            calcPercent(17, 66);
            //Get storage units
            if (!(await StoreManager.StorageUnitStore.SyncAsync()))
            {
                return false;
            }
            calcPercent(18, 66);
            //Get system history
            if (!(await StoreManager.SystemHistoryStore.SyncAsync()))
            {
                return false;
            }
            calcPercent(20, 66);
            if (!(await StoreManager.TrackingidStore.SyncAsync()))
            {
                return false;
            }
            calcPercent(21, 66);
            if (!(await StoreManager.UN_Hazard_ClassesStore.SyncAsync()))
            {
                return false;
            }
            calcPercent(23, 66);
            if (!(await StoreManager.Waste_CategoryStore.SyncAsync()))
            {
                return false;
            }
            calcPercent(24, 66);
            if (!(await StoreManager.WasteMasterStore.SyncAsync()))
            {
                return false;
            }
            calcPercent(25, 66);
            if (!(await StoreManager.HZP_XRef_Waste_UNNumbersStore.SyncAsync()))
            {
                return false;
            }
            calcPercent(29, 66);

            if (!(await StoreManager.XRef_Zone_WasteStore.SyncAsync()))
            {
                return false;
            }
            calcPercent(30, 66);
            if (!(await StoreManager.ZoneStore.SyncAsync()))
            {
                return false;
            }
            calcPercent(31, 66);
            if (!(await StoreManager.ZoneTypesStore.SyncAsync()))
            {
                return false;
            }

            calcPercent(32, 66);
            if (!(await StoreManager.LabSmallContainersStore.SyncAsync()))
            {
                return false;
            }
            calcPercent(33, 66);
            if (!(await StoreManager.SysParamStore.SyncAsync()))
            {
                return false;
            }
            calcPercent(34, 66);
            if (!(await StoreManager.UN_ImagesStore.SyncAsync()))
            {
                return false;
            }

            calcPercent(35, 66);
            if (!(await StoreManager.UOMStore.SyncAsync()))
            {
                return false;
            }

            calcPercent(36, 66);
            if (!(await StoreManager.UOMTypeStore.SyncAsync()))
            {
                return false;
            }
            calcPercent(37, 66);

            // Compatibility_Members
            if (!(await StoreManager.Compatibility_MembersStore.SyncAsync()))
            {
                return false;
            }
            calcPercent(38, 66);

            // Department
            if (!(await StoreManager.DepartmentStore.SyncAsync()))
            {
                return false;
            }
            calcPercent(39, 66);

            // DangerousGoodsList
            if (!(await StoreManager.DangerousGoodsListStore.SyncAsync()))
            {
                return false;
            }
            calcPercent(40, 66);

            // ShippingIDs
            if (!(await StoreManager.ShippingIDsStore.SyncAsync()))
            {
                return false;
            }
            calcPercent(41, 66);

            // System_Activity_Codes
            if (!(await StoreManager.System_Activity_CodesStore.SyncAsync()))
            {
                return false;
            }
            calcPercent(42, 66);

            // System_Activity_Types
            if (!(await StoreManager.System_Activity_TypesStore.SyncAsync()))
            {
                return false;
            }
            calcPercent(43, 66);

            // Disposal_Route_Header
            if (!(await StoreManager.Disposal_Route_HeaderStore.SyncAsync()))
            {
                return false;
            }
            calcPercent(44, 66);

            // Inspection_Checks
            if (!(await StoreManager.Inspection_ChecksStore.SyncAsync()))
            {
                return false;
            }
            calcPercent(45, 66);

            // Inspection_Results
            if (!(await StoreManager.Inspection_ResultsStore.SyncAsync()))
            {
                return false;
            }
            calcPercent(46, 66);

            // Inspection_Results_Header
            if (!(await StoreManager.Inspection_Results_HeaderStore.SyncAsync()))
            {
                return false;
            }
            calcPercent(47, 66);

            // OnSite_Disposition
            if (!(await StoreManager.OnSite_DispositionStore.SyncAsync()))
            {
                return false;
            }
            calcPercent(48, 66);

            // Storage_Unit_History
            if (!(await StoreManager.StorageUnitHistoryStore.SyncAsync()))
            {
                return false;
            }
            calcPercent(49, 66);

            // TrackingID_History
            if (!(await StoreManager.TrackingIDHistoryStore.SyncAsync()))
            {
                return false;
            }
            calcPercent(50, 66);

            // TrackingID_Extension
            if (!(await StoreManager.TrackingID_ExtensionStore.SyncAsync()))
            {
                return false;
            }
            calcPercent(51, 66);

            // Nuclide_List
            if (!(await StoreManager.Nuclide_ListStore.SyncAsync()))
            {
                return false;
            }
            calcPercent(52, 66);

            // Received_Unit_Master
            if (!(await StoreManager.Received_Unit_MasterStore.SyncAsync()))
            {
                return false;
            }
            calcPercent(53, 66);

            // Received_Units
            if (!(await StoreManager.Received_UnitsStore.SyncAsync()))
            {
                return false;
            }
            calcPercent(54, 66);

            // Received_Unit_Reasons
            if (!(await StoreManager.Received_Unit_ReasonsStore.SyncAsync()))
            {
                return false;
            }
            calcPercent(55, 66);

            if (!(await StoreManager.CycleCountHeaderStore.SyncAsync()))
            {
                 return false;
             }
            calcPercent(56, 66);

            if (!(await StoreManager.CycleCountDetailStore.SyncAsync()))
            {
                return false;
            }
            calcPercent(57, 66);

            if (!(await StoreManager.StorageUnitPendingStore.SyncAsync()))
            {
                return false;
            }
            calcPercent(58, 66);

            if (!(await StoreManager.StorageUnitRejectedStore.SyncAsync()))
            {
                return false;
            }
            calcPercent(59, 66);

            //XRef_Unit_Types_Weight
            if (!(await StoreManager.XRef_Unit_Types_WeightStore.SyncAsync()))
            {
                return false;
            }
            calcPercent(60, 66);

            //USEPAWasteCodes
            if (!(await StoreManager.USEPAWasteCodesStore.SyncAsync()))
            {
                return false;
            }
            calcPercent(61, 66);

            //USEPA_WasteArrayStore
            if (!(await StoreManager.USEPAWasteArrayStore.SyncAsync()))
            {
                return false;
            }
            calcPercent(62, 66);

            //Disposal_Route_DetailStore
            if (!(await StoreManager.Disposal_Route_DetailStore.SyncAsync()))
            {
                return false;
            }
            calcPercent(63, 66);

            //PrintQueueStore
            if (!(await StoreManager.PrintQueueStore.SyncAsync()))
            {
                return false;
            }
            calcPercent(64, 66);

            //CampaignsStore
            if (!(await StoreManager.CampaignsStore.SyncAsync()))
            {
                return false;
            }
            calcPercent(65, 66);

            //DeletedRowsStore
            if (!(await StoreManager.DeletedRowsStore.SyncAsync()))
            {
                return false;
            }
            // Last store in the sequence; progress reaches 100 here, before the user profile call.
            calcPercent(66, 66);


            // Runs only after all stores succeed. It can replace the site and zone in
            // Globals.user, which the next ExecuteLoadMenuOptionsAsync reads for its labels.
            await SyncUserInfo();


            return true;
        }
        /// <summary>
        /// Fetches the user's profile from the sync server's api/initHaz and copies part of it into
        /// Globals.user, then compares clocks. It returns true only for a 200 OK response whose
        /// server UTC time is within 10 minutes of the device. Any other status, an exception, or
        /// drift beyond that window gives false.
        /// </summary>
        private async Task<bool> SyncUserInfo()
        {
            _forceLogOff = false;
            // The client and its native message handler live only for this one request and are
            // disposed on exit.
            using (HttpClient client = new HttpClient(new ModernHttpClient.NativeMessageHandler()))
            {
                // k starts as the stored iv and is passed by ref to Crypto.Encrypt, which can
                // replace it. The iv header is added after encryption so that the server receives
                // the value actually used.
                var k = Globals.user.iv;
                client.BaseAddress = new Uri(Globals.user.HZ_SyncAddress);
                client.DefaultRequestHeaders.Add("InstallationCode", Globals.user.HZ_InstallationCode);
                // encrypt user and password and use it for authentication
                client.DefaultRequestHeaders.Add("Authent", Crypto.Encrypt(Globals.user.HZ_User + ":" + Globals.user.HZ_Password, ref k));
                client.DefaultRequestHeaders.Add("iv", Convert.ToBase64String(k));
                // Customer comes from Settings rather than from Globals.user.
                client.DefaultRequestHeaders.Add("Customer", Settings.PastCustomer);
                client.DefaultRequestHeaders.Add("ZUMO-API-VERSION", "2.0.0");
                client.DefaultRequestHeaders.Add("DeviceName", CrossDeviceInfo.Current.Model);
                client.DefaultRequestHeaders.Add("DeviceID", CrossDeviceInfo.Current.Id);
                client.DefaultRequestHeaders.Add("Version", "2.1.920");
                client.DefaultRequestHeaders.Add("Platform", CrossDeviceInfo.Current.Platform.ToString());

                try
                {
                    // Resolved against BaseAddress from HZ_SyncAddress. Under standard Uri rules,
                    // a base without a trailing slash loses its last path segment to this path.
                    var response = await client.GetAsync("api/initHaz");
                    using (var stream = await response.Content.ReadAsStreamAsync())
                    {
                        // The body stream is opened before the status check but is parsed only for
                        // 200 OK.
                        if (response.StatusCode == System.Net.HttpStatusCode.OK)
                        {
                            // Only the five fields below are copied; every other field of
                            // Globals.user, including the credentials and iv used above, keeps its
                            // local value.
                            HZT_Users syncUser = JsonConvert.DeserializeObject<HZT_Users>(new StreamReader(stream).ReadToEnd());
                            Globals.user.HZ_InstallationCode = syncUser.HZ_InstallationCode;
                            Globals.user.HZ_FullName = syncUser.HZ_FullName;
                            Globals.user.HZ_Site = syncUser.HZ_Site;
                            Globals.user.HZ_Zone = syncUser.HZ_Zone;
                            Globals.user.HZ_InitialMenu = syncUser.HZ_InitialMenu;


                            var nowUTCDateTime = DateTime.UtcNow;
                            // The difference is in minutes and is positive when the device clock
                            // is ahead. For example, a device at 12:00 and a server at 11:48 gives
                            // 12, which is outside the ±10 window and forces sign-out; exactly 10
                            // is still accepted.
                            var secsDiff = nowUTCDateTime.Subtract(syncUser.ServerUTCDateTime).TotalMinutes;
                            if ((secsDiff > 10) || (secsDiff < -10))
                            {
                                _forceLogOff = true;
                                // The localized template receives a line break as {0}, then the
                                // device and server UTC times as {1} and {2}, each formatted as
                                // day-month-year and hour:minute.
                                string text = string.Format(Localize.GetString("UTC_Different_Between_Device_And_Server"), Environment.NewLine, nowUTCDateTime.ToString("dd-MMM-yy  HH:mm"), syncUser.ServerUTCDateTime.ToString("dd-MMM-yy  HH:mm"));
                                // Awaited, so the method returns false only after the user
                                // dismisses the alert.
                                await Globals.App.MainPage.DisplayAlert("", text, Localize.GetString("Ok"));
                                return false;
                            }
                            return true;
                        }
                        else
                        {
                            return false;
                        }
                    }
                }
                catch (Exception ex)
                {
                    // Network, parse and alert failures all become false; _forceLogOff keeps
                    // whatever value it had when the exception was thrown.
                    return false;
                }
            }
        }
        /// <summary>
        /// Always returns true. Decimal division keeps the fraction before scaling, and the int
        /// cast truncates: 2/66*100 = 3.03 becomes 3. Assigning through syncPercent notifies the
        /// SyncPercent label.
        /// </summary>
        bool calcPercent(decimal taskNum, decimal totalTables)
        {
            syncPercent = (int)(taskNum / totalTables * 100);
            return true;
        }
    }
}
