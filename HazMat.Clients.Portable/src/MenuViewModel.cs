/*
 * Builds the main menu from locally stored applet and submenu records, and runs a full data sync.
 * A force refresh syncs every store in a fixed order, updating a percentage that bound views read
 * as text, then calls the server for the current user's details and checks the device clock. After
 * a sync it either reloads the menu or, if the clock check failed, sends a force log-off message.
 * Menu loading maps applet headers to menu options with default icons, appends submenu entries,
 * and keeps only applet names on a fixed allow-list. The shared IsBusy flag guards loading, so the
 * calls must run in the order shown.
 */
using System;
using System.Threading.Tasks;
using System.Linq;
using System.Collections.Generic;
using System.Net.Http;
using MvvmHelpers;
using Xamarin.Forms;
using System.Windows.Input;
using HazMat.DataObjects;
using HazMat.Utils.Helpers;
using HazMat.DataStore.Abstractions;

namespace HazMat.Clients.Portable
{
    /// <summary>
    /// Main menu view model which mainly calls store managers for syncing data
    /// </summary>
    public class MenuViewModel : ViewModelBase
    {
        /// <summary>
        /// Gets the menu options.
        /// </summary>
        public ObservableRangeCollection<HazMatMenuOption> MenuOptions { get; } = new ObservableRangeCollection<HazMatMenuOption>();
        /// <summary>
        /// Backing value for syncPercent, holding a whole number from 0 to 100 set by calcPercent
        /// during Sync.
        /// </summary>
        private int syncPercentvalue;

        /// <summary>
        /// Initializes a new instance of the <see cref="T:HazMat.Clients.Portable.MenuViewModel"/> class.
        /// </summary>
        /// <param name="navigation">Navigation.</param>
        public MenuViewModel(INavigation navigation) : base (navigation)
        {
            // Starts 45 minutes after construction (UTC), and is pushed 45 minutes ahead again
            // each time the menu loads; this class only writes it.
            NextForceRefresh = DateTime.UtcNow.AddMinutes(45);
        }

        /// <summary>
        /// Gets or sets the sync percent.
        /// </summary>
        /// <value>The sync percent.</value>
        public int syncPercent
        {
            get { return syncPercentvalue; }
            set
            {
                syncPercentvalue = value;
                // Raises the change for the formatted SyncPercent text rather than for this
                // integer, so bindings to the progress label refresh on each step.
                OnPropertyChanged("SyncPercent");
            }
        }
            
        /// <summary>
        /// Gets the sync percent.
        /// </summary>
        /// <value>The sync percent.</value>
        public string SyncPercent
        {
            // Built on each read from syncPercent, so at 33 of 66 stores it gives the localized
            // "Syncing" text followed by ": 50%".
            get { return Localize.GetString("Syncing") + ": " + syncPercent + "%"; }
        }
        /// <summary>
        /// Set only by SyncUserInfo when device and server clocks differ by more than ten minutes;
        /// ExecuteForceRefreshCommandAsync reads it to choose between logging off and reloading the
        /// menu.
        /// </summary>
        private bool _forceLogOff = false;

        /// <summary>
        /// Gets or sets the initial menu.
        /// </summary>
        /// <value>The initial menu.</value>
        public string InitialMenu { get; set; }
        /// <summary>
        /// Gets or sets the next force refresh.
        /// </summary>
        /// <value>The next force refresh.</value>
        public DateTime NextForceRefresh { get; set; }
        /// <summary>
        /// Created on first access and reused after that, so every binding gets the same command
        /// instance.
        /// </summary>
        ICommand forceRefreshCommand;

        /// <summary>
        /// Gets the force refresh command.
        /// </summary>
        /// <value>The force refresh command.</value>
        public ICommand ForceRefreshCommand => forceRefreshCommand ?? (forceRefreshCommand = new Command(async () => await ExecuteForceRefreshCommandAsync()));

        /// <summary>
        /// Executes the force refresh command.
        /// </summary>
        /// <returns>The force refresh command async.</returns>
        public async Task ExecuteForceRefreshCommandAsync()
        {
            // Resets the progress to 0% so a new run does not start from the last run's value.
            syncPercent = 0;
            IsBusy = true;
            // Sync stops at the first store that fails and returns false, so LastSync is only
            // recorded when every store synced.
            if (await Sync())
            {
                IsBusy = false;
                // Stored in local time, unlike the UTC values used for NextForceRefresh and the
                // clock check.
                Settings.LastSync = DateTime.Now;
            }
            // IsBusy must be cleared before the menu reload, because ExecuteLoadMenuOptionsAsync
            // returns at once while IsBusy is true.
            IsBusy = false;
            // The flag is set by SyncUserInfo, which runs at the end of Sync; when it is set, the
            // menu is not reloaded and the app gets the log-off message with argument 0.
            if (_forceLogOff)
            {
                MessagingCenter.Send<Application, int>(Globals.App, "MenuPage_ForceLogOff", 0);
            }
            else
            {
                await ExecuteLoadMenuOptionsAsync(false);
            }
        }

        /// <summary>
        /// Generic Command whose bool parameter is passed on as the force argument of
        /// ExecuteLoadMenuOptionsAsync.
        /// </summary>
        ICommand loadMenuOptionsCommand;
        /// <summary>
        /// Gets the load menu options command.
        /// </summary>
        /// <value>The load menu options command.</value>
        public ICommand LoadMenuOptionsCommand => loadMenuOptionsCommand ?? (loadMenuOptionsCommand = new Command<bool>(async (f) => await ExecuteLoadMenuOptionsAsync(f)));

        /// <summary>
        /// Executes the load menu options command.
        /// </summary>
        /// <returns>The task.</returns>
        /// <param name="force">If set to <c>true</c> force.</param>
        async Task<bool> ExecuteLoadMenuOptionsAsync(bool force = false)
        {
            // Stops re-entry while a sync or another load holds IsBusy; the false result tells the
            // caller nothing was loaded.
            if (IsBusy)
                return false;

            try
            {
                // Each load pushes the next force refresh 45 minutes past now.
                NextForceRefresh = DateTime.UtcNow.AddMinutes(45);
                IsBusy = true;
                await InitMenuOptionsAsync(false);
            }
            catch (Exception)
            {
            }
            finally
            {
                IsBusy = false;
                // Runs whether or not loading threw, so listeners to "Toggle" are always told a
                // load attempt finished.
                MessagingCenter.Send("", "Toggle");
            }
            IsBusy = false;
            // Returns true whenever the busy check passed, even if loading threw and the exception
            // was swallowed above.
            return true;
        }

        /// <summary>
        /// Inits the menu options async.
        /// </summary>
        /// <returns>The menu options async.</returns>
        /// <param name="force">If set to <c>true</c> force.</param>
        private async Task<bool> InitMenuOptionsAsync(bool force)
        {
            // The store results are cast to List, so both stores must return List instances for
            // InitialMenu or the cast throws and the menu stays unchanged.
            var mobileMenusSubMenuDetails = (List<HZP_MobileMenusSubMenuDetails>)await StoreManager.MobileMenusSubMenuDetailsStore.GetMobileMenusSubMenuDetailsByMainMenu(force, InitialMenu);
            var menuOptions = (from applet in (List<HZP_MobileMenusAppletHeader>)await StoreManager.MobileMenusAppletHeaderStore.GetMobileMenusAppletHeaderByMainMenu(force, InitialMenu)
                               select new HazMatMenuOption
                               {
                                   // Each applet becomes a type "1" option with its name
                                   // upper-cased; a known name uses its own HZ_Icon when set and a
                                   // bundled default when null, e.g. "hz1041" with no icon gives
                                   // "sub.png", while any other name gets a null icon.
                                   HZ_InstallationCode = applet.HZ_InstallationCode,
                                   HZ_MenuName = applet.HZ_AppDisplayName,
                                   HZ_ParentMenuName = applet.HZ_MenuName,
                                   HZ_Seq = applet.HZ_AppletSeq,
                                   HZ_AppletName = applet.HZ_AppletName.ToUpper(),
                                   HZ_IconName = applet.HZ_AppletName.ToUpper()=="HZ1005" && applet.HZ_Icon == null? "create.png"
                                   : applet.HZ_AppletName.ToUpper() == "HZ1005" ? applet.HZ_Icon
                                   : applet.HZ_AppletName.ToUpper() == "HZ1041" && applet.HZ_Icon == null?"sub.png"
                                   : applet.HZ_AppletName.ToUpper() == "HZ1041" ? applet.HZ_Icon
                                   : applet.HZ_AppletName.ToUpper() == "SELRIZA_INSPECTZONE" && applet.HZ_Icon == null?"inspect.png"
                                   : applet.HZ_AppletName.ToUpper() == "SELRIZA_INSPECTZONE" ? applet.HZ_Icon
                                   : applet.HZ_AppletName.ToUpper() == "DISPOSE" && applet.HZ_Icon == null?"remove.png"
                                   : applet.HZ_AppletName.ToUpper() == "DISPOSE" ? applet.HZ_Icon
                                   : applet.HZ_AppletName.ToUpper() == "HZ1040" && applet.HZ_Icon == null?"add.png"
                                   : applet.HZ_AppletName.ToUpper() == "HZ1040" ? applet.HZ_Icon
                                   : applet.HZ_AppletName.ToUpper() == "HZ1029" && applet.HZ_Icon == null?"calc.png"
                                   : applet.HZ_AppletName.ToUpper() == "HZ1029" ? applet.HZ_Icon
                                   : applet.HZ_AppletName.ToUpper() == "HZ1003" && applet.HZ_Icon == null?"location.png"
                                   : applet.HZ_AppletName.ToUpper() == "HZ1003" ? applet.HZ_Icon
                                   : applet.HZ_AppletName.ToUpper() == "HZ1034" && applet.HZ_Icon == null?"sync.png"
                                   : applet.HZ_AppletName.ToUpper() == "HZ1034" ? applet.HZ_Icon
                                   : applet.HZ_AppletName.ToUpper() == "HZ1022" && applet.HZ_Icon == null?"add.png"
                                   : applet.HZ_AppletName.ToUpper() == "HZ1022" ? applet.HZ_Icon
                                   : applet.HZ_AppletName.ToUpper() == "HZ1038" && applet.HZ_Icon == null?"info.png"
                                   : applet.HZ_AppletName.ToUpper() == "HZ1038" ? applet.HZ_Icon
                                   : applet.HZ_AppletName.ToUpper() == "HZ1006" && applet.HZ_Icon == null?"move.png"
                                   : applet.HZ_AppletName.ToUpper() == "HZ1006" ? applet.HZ_Icon
                                   : applet.HZ_AppletName.ToUpper() == "MOVE_AND_WEIGH" && applet.HZ_Icon == null?"move.png"
                                   : applet.HZ_AppletName.ToUpper() == "MOVE_AND_WEIGH" ? applet.HZ_Icon
                                   : applet.HZ_AppletName.ToUpper() == "HZ1008" && applet.HZ_Icon == null?"combine.png"
                                   : applet.HZ_AppletName.ToUpper() == "HZ1008" ? applet.HZ_Icon
                                   : applet.HZ_AppletName.ToUpper() == "HZ1014" && applet.HZ_Icon == null?"split.png"
                                   : applet.HZ_AppletName.ToUpper() == "HZ1014" ? applet.HZ_Icon
                                   : applet.HZ_AppletName.ToUpper() == "HZ1037" && applet.HZ_Icon == null?"pack.png"
                                   : applet.HZ_AppletName.ToUpper() == "HZ1037" ? applet.HZ_Icon
                                   : applet.HZ_AppletName.ToUpper() == "HZ1049" && applet.HZ_Icon == null?"overpack.png"
                                   : applet.HZ_AppletName.ToUpper() == "HZ1049" ? applet.HZ_Icon
                                   : applet.HZ_AppletName.ToUpper() == "HZ1028" && applet.HZ_Icon == null?"classify.png"
                                   : applet.HZ_AppletName.ToUpper() == "HZ1028" ? applet.HZ_Icon
                                   : applet.HZ_AppletName.ToUpper() == "HZ1030" && applet.HZ_Icon == null?"reprint.png"
                                   : applet.HZ_AppletName.ToUpper() == "HZ1030" ? applet.HZ_Icon
                                   : applet.HZ_AppletName.ToUpper() == "HZ1015" && applet.HZ_Icon == null?"receive.png"
                                   : applet.HZ_AppletName.ToUpper() == "HZ1015" ? applet.HZ_Icon
                                   : applet.HZ_AppletName.ToUpper() == "PENDING_UNITS" && applet.HZ_Icon == null?"entrance_enter_open.png"
                                   : applet.HZ_AppletName.ToUpper() == "PENDING_UNITS" ? applet.HZ_Icon
                                   : applet.HZ_AppletName.ToUpper() == "INTERSITE_ACCEPTANCE" && applet.HZ_Icon == null?"entrance_enter_open.png"
                                   : applet.HZ_AppletName.ToUpper() == "INTERSITE_ACCEPTANCE" ? applet.HZ_Icon
                                   : applet.HZ_AppletName.ToUpper() == "CYCLECOUNT" && applet.HZ_Icon == null?"stockcount.png"
                                   : applet.HZ_AppletName.ToUpper() == "CYCLECOUNT" ? applet.HZ_Icon
                                   : applet.HZ_AppletName.ToUpper() == "CREATEBATCH" && applet.HZ_Icon == null?"create.png"
                                   : applet.HZ_AppletName.ToUpper() == "CREATEBATCH" ? applet.HZ_Icon
                                   : applet.HZ_AppletName.ToUpper() == "SETDISPOSALROUTE" && applet.HZ_Icon == null?"classify.png"
                                   : applet.HZ_AppletName.ToUpper() == "SETDISPOSALROUTE" ? applet.HZ_Icon
                                   : applet.HZ_AppletName.ToUpper() == "ADDTOBATCH" && applet.HZ_Icon == null?"classify.png"
                                   : applet.HZ_AppletName.ToUpper() == "ADDTOBATCH" ? applet.HZ_Icon
                                   : applet.HZ_AppletName.ToUpper() == "HZ1011" && applet.HZ_Icon == null?"clean.png"
                                   : applet.HZ_AppletName.ToUpper() == "HZ1011" ? applet.HZ_Icon
                                   : null,
                                   HZ_MenuType = "1"
                               }).OrderBy(m => m.HZ_Seq).ToList();
            // Submenus are sorted among themselves and appended after the already sorted applets,
            // so every applet comes before every submenu whatever their sequence numbers; they use
            // icon "submenu.png" and type "0".
            menuOptions.AddRange((from detail in mobileMenusSubMenuDetails
                                  select new HazMatMenuOption
                                  {
                                      HZ_InstallationCode = detail.HZ_InstallationCode,
                                      HZ_MenuName = detail.HZ_SubMenuName,
                                      HZ_ParentMenuName = detail.HZ_MainMenuName,
                                      HZ_Seq = detail.HZ_SubSeq,
                                      HZ_IconName = "submenu.png",
                                      HZ_MenuType = "0"
                                  }).OrderBy(m => m.HZ_Seq));
            // Allow-list of upper-case applet names that may appear in the menu; it holds the same
            // names as the icon chain above, so a new applet must be added to both.
            var menuList = new List<string>();
            menuList.Add("DISPOSE");
            menuList.Add("SELRIZA_INSPECTZONE");
            menuList.Add("HZ1005");
            menuList.Add("HZ1006");
            menuList.Add("HZ1008");
            menuList.Add("HZ1014");
            menuList.Add("HZ1011");
            menuList.Add("HZ1041");
            menuList.Add("HZ1040");
            menuList.Add("HZ1029");
            menuList.Add("HZ1003");
            menuList.Add("HZ1038");
            menuList.Add("HZ1022");
            menuList.Add("HZ1037");
            menuList.Add("HZ1015");
            menuList.Add("HZ1049");
            menuList.Add("HZ1028");
            menuList.Add("CYCLECOUNT");
            menuList.Add("PENDING_UNITS");
            menuList.Add("INTERSITE_ACCEPTANCE");
            menuList.Add("MOVE_AND_WEIGH");
            menuList.Add("CREATEBATCH");
            menuList.Add("SETDISPOSALROUTE");
            menuList.Add("ADDTOBATCH");
            menuList.Add("HZ1034");

            // HZ1030 is allowed on every platform except iOS, so that applet never shows on iOS
            // even if the store returns it.
            if (Device.RuntimePlatform != "iOS")
            {
                menuList.Add("HZ1030");
            }


            IsBusy = false;
            // Submenu entries set no applet name and are kept by the null check, while applets
            // must match the list exactly; ReplaceRange swaps the whole collection in one call.
            MenuOptions.ReplaceRange(menuOptions.Where(m => m.HZ_AppletName == null || menuList.Contains(m.HZ_AppletName)));
            return true;
        }

        /// <summary>
        /// Gets the menu option async.
        /// </summary>
        /// <returns>The menu option async.</returns>
        /// <param name="AppletName">Applet name.</param>
        public async Task<HazMatMenuOption> GetMenuOptionAsync(string AppletName)
        {
            // Loads the menu on first use, so a lookup works before the menu page has loaded; if
            // loading gives no options, each call loads again.
            if (MenuOptions.Count == 0)
                await InitMenuOptionsAsync(false);

            return MenuOptions.Where((HazMatMenuOption m) =>
                                     {
                                         // Both sides are trimmed and upper-cased before
                                         // comparing, so " hz1005" matches "HZ1005"; AppletName
                                         // must not be null, and the result is null when nothing
                                         // matches.
                                         return m.HZ_AppletName != null && m.HZ_AppletName.ToUpper().Trim() == AppletName.ToUpper().Trim();
                                     }).FirstOrDefault();
        }

        /// <summary>
        /// Synchs all the tables
        /// </summary>
        /// <returns>The sync.</returns>
        public async Task<bool> Sync()
        {
            // Stores sync one at a time in this order, and the first failure returns false at
            // once, leaving later stores unsynced and the progress at the last step reached.
            if (!await StoreManager.Batch_InfoStore.SyncAsync())
                return false;
            // Each step passes its step number over 66, so after the first store the progress is
            // 1/66 of 100, which is 1.51 and truncates to 1%.
            calcPercent(1, 66);
            if (!await StoreManager.Business_CardsStore.SyncAsync())
                return false;
            calcPercent(2, 66);
            if (!await StoreManager.Client_NextIDsStore.SyncAsync())
                return false;
            calcPercent(3, 66);
            if (!await StoreManager.HZP_HAZ_Restricted_Locn_HazClass_XRefStore.SyncAsync())
                return false;
            calcPercent(4, 66);

            if (!await StoreManager.InstParamsStore.SyncAsync())
                return false;
            calcPercent(5, 66);
            if (!await StoreManager.LabelFormatDesignStore.SyncAsync())
                return false;
            calcPercent(6, 66);
            if (!await StoreManager.MobileMenusAppletDetailsStore.SyncAsync())
                return false;
            calcPercent(7, 66);
            if (!await StoreManager.MobileMenusAppletHeaderStore.SyncAsync())
                return false;
            calcPercent(8, 66);
            if (!await StoreManager.MobileMenusHeaderStore.SyncAsync())
                return false;
            calcPercent(9, 66);
            if (!await StoreManager.MobileMenusSubMenuDetailsStore.SyncAsync())
                return false;
            calcPercent(10, 66);
            if(!await StoreManager.PrinterStore.SyncAsync())
                return false;
            calcPercent(11, 66);
            if (!await StoreManager.ProjectStore.SyncAsync())
                return false;
            calcPercent(12, 66);
            if (!await StoreManager.ScaleStore.SyncAsync())
                return false;
            calcPercent(13, 66);
            if (!await StoreManager.SiteStore.SyncAsync())
                return false;
            calcPercent(14, 66);
            if (!await StoreManager.Storage_Unit_StatusStore.SyncAsync())
                return false;
            calcPercent(15, 66);
            if (!await StoreManager.StorageUnitTypeStore.SyncAsync())
                return false;
            calcPercent(16, 66);
            if (!await StoreManager.Storage_Unit_Waste_Category_XRefStore.SyncAsync())
                return false;
            calcPercent(17, 66);
            if (!await StoreManager.StorageUnitStore.SyncAsync())
                return false;
            calcPercent(18, 66);
            if (!await StoreManager.SystemHistoryStore.SyncAsync())
                return false;
            calcPercent(20, 66);
            if (!await StoreManager.TrackingidStore.SyncAsync())
                return false;
            calcPercent(21, 66);

            if (!await StoreManager.UN_Hazard_ClassesStore.SyncAsync())
                return false;
            calcPercent(23, 66);
            if (!await StoreManager.Waste_CategoryStore.SyncAsync())
                return false;
            calcPercent(24, 66);
            if (!await StoreManager.WasteMasterStore.SyncAsync())
                return false;
            calcPercent(25, 66);
            if (!await StoreManager.HZP_XRef_Waste_UNNumbersStore.SyncAsync())
                return false;
            calcPercent(29, 66);
            if (!await StoreManager.XRef_Zone_WasteStore.SyncAsync())
                return false;
            calcPercent(30, 66);
            if (!await StoreManager.ZoneStore.SyncAsync())
                return false;
            calcPercent(31, 66);
            if (!await StoreManager.ZoneTypesStore.SyncAsync())
                return false;
            calcPercent(32, 66);
            if (!await StoreManager.LabSmallContainersStore.SyncAsync())
                return false;
            calcPercent(33, 66);
            if (!await StoreManager.SysParamStore.SyncAsync())
                return false;
            calcPercent(34, 66);
            if (!await StoreManager.UN_ImagesStore.SyncAsync())
                return false;
            calcPercent(35, 66);
            if (!await StoreManager.UOMStore.SyncAsync())
                return false;
            calcPercent(36, 66);
            if (!await StoreManager.UOMTypeStore.SyncAsync())
                return false;
            calcPercent(37, 66);
            if (!await StoreManager.Compatibility_MembersStore.SyncAsync())
                return false;
            calcPercent(38, 66);
            if (!await StoreManager.DepartmentStore.SyncAsync())
                return false;
            calcPercent(39, 66);
            if (!await StoreManager.DangerousGoodsListStore.SyncAsync())
                return false;
            calcPercent(40, 66);
            if (!await StoreManager.ShippingIDsStore.SyncAsync())
                return false;
            calcPercent(41, 66);
            if (!await StoreManager.System_Activity_CodesStore.SyncAsync())
                return false;
            calcPercent(42, 66);
            if (!await StoreManager.System_Activity_TypesStore.SyncAsync())
                return false;
            calcPercent(43, 66);
            if (!await StoreManager.Disposal_Route_HeaderStore.SyncAsync())
                return false;
            calcPercent(44, 66);
            if (!await StoreManager.Inspection_ChecksStore.SyncAsync())
                return false;
            calcPercent(45, 66);
            if (!await StoreManager.Inspection_ResultsStore.SyncAsync())
                return false;
            calcPercent(46, 66);
            if (!await StoreManager.Inspection_Results_HeaderStore.SyncAsync())
                return false;
            calcPercent(47, 66);
            if (!await StoreManager.OnSite_DispositionStore.SyncAsync())
                return false;
            calcPercent(48, 66);
            if (!await StoreManager.StorageUnitHistoryStore.SyncAsync())
                return false;
            calcPercent(49, 66);
            if (!await StoreManager.TrackingIDHistoryStore.SyncAsync())
                return false;
            calcPercent(50, 66);
            if (!await StoreManager.TrackingID_ExtensionStore.SyncAsync())
                return false;
            calcPercent(51, 66);
            if (!await StoreManager.Nuclide_ListStore.SyncAsync())
                return false;
            calcPercent(52, 66);
            if (!await StoreManager.Received_Unit_MasterStore.SyncAsync())
                return false;
            calcPercent(53, 66);
            if (!await StoreManager.Received_UnitsStore.SyncAsync())
                return false;
            calcPercent(54, 66);
            if(!await StoreManager.Received_Unit_ReasonsStore.SyncAsync())
                return false;
            calcPercent(55, 66);
            if(!await StoreManager.CycleCountHeaderStore.SyncAsync())
                return false;
            calcPercent(56, 66);
            if (!await StoreManager.CycleCountDetailStore.SyncAsync())
                return false;
            calcPercent(57, 66);

            if (!await StoreManager.StorageUnitPendingStore.SyncAsync())
                return false;
            calcPercent(58, 66);
            if(!await StoreManager.StorageUnitRejectedStore.SyncAsync())
                return false;
            calcPercent(59, 66);
            if(!await StoreManager.XRef_Unit_Types_WeightStore.SyncAsync())
                return false;
            calcPercent(60, 66);
            if(!await StoreManager.USEPAWasteCodesStore.SyncAsync())
                return false;
            calcPercent(61, 66);
            if(!await StoreManager.USEPAWasteArrayStore.SyncAsync())
                return false;
            calcPercent(62, 66);
            if(!await StoreManager.Disposal_Route_DetailStore.SyncAsync())
                return false;
            calcPercent(63, 66);
            if (!await StoreManager.PrintQueueStore.SyncAsync())
                return false;
            calcPercent(64,66);
            if (!await StoreManager.CampaignsStore.SyncAsync())
                return false;
            calcPercent(65, 66);
            if (!await StoreManager.DeletedRowsStore.SyncAsync())
                return false;
            // The last store gives 66/66, so the bar reaches exactly 100% before the user info
            // call.
            calcPercent(66, 66);

            // The result is not used for Sync's return value; a clock mismatch reaches the caller
            // only through _forceLogOff.
            await SyncUserInfo();

            return true;
        }

        /// <summary>
        /// Syncs the user info.
        /// </summary>
        /// <returns>The user info.</returns>
        async Task<bool> SyncUserInfo()
        {
            try
            {
                // Cleared at the start of each call so a log-off from an earlier run does not
                // carry over when this check passes.
                _forceLogOff = false;
                // Disposed at the end of the using block, so each call makes a new client with the
                // ModernHttpClient native handler.
                using (var httpClient = new HttpClient(new ModernHttpClient.NativeMessageHandler()))
                {
                    try
                    {
                        byte[] iv = Globals.user.iv;
                        httpClient.BaseAddress = new Uri(Globals.user.HZ_SyncAddress);
                        httpClient.DefaultRequestHeaders.Add("InstallationCode", Globals.user.HZ_InstallationCode);
                        // User name and password are joined with a colon and encrypted; iv is
                        // passed by ref, so the iv header sends, in Base64, whatever value Encrypt
                        // leaves in it.
                        httpClient.DefaultRequestHeaders.Add("Authent", Crypto.Encrypt(Globals.user.HZ_User + ":" + Globals.user.HZ_Password, ref iv));
                        httpClient.DefaultRequestHeaders.Add("iv", Convert.ToBase64String(iv));
                        httpClient.DefaultRequestHeaders.Add("Customer", Settings.PastCustomer);
                        httpClient.DefaultRequestHeaders.Add("ZUMO-API-VERSION", "2.0.0");
                        httpClient.DefaultRequestHeaders.Add("DeviceName", Plugin.DeviceInfo.CrossDeviceInfo.Current.Model);
                        httpClient.DefaultRequestHeaders.Add("DeviceID", Plugin.DeviceInfo.CrossDeviceInfo.Current.Id);
                        httpClient.DefaultRequestHeaders.Add("Version", "2.1.920");
                        httpClient.DefaultRequestHeaders.Add("Platform", Plugin.DeviceInfo.CrossDeviceInfo.Current.Platform.ToString());
                        // Relative path resolved against the user's HZ_SyncAddress set as
                        // BaseAddress above.
                        var response = await httpClient.GetAsync("api/initHaz");

                        using (var responseStream = await response.Content.ReadAsStreamAsync())
                        {
                            // Only a 200 response is read; any other status returns false without
                            // changing the user.
                            if (response.StatusCode == System.Net.HttpStatusCode.OK)
                            {
                                var data = new System.IO.StreamReader(responseStream).ReadToEnd();
                                var hzUser = Newtonsoft.Json.JsonConvert.DeserializeObject<HZT_Users>(data);
                                // These five fields are copied before the clock check, so they are
                                // updated even when the check forces a log-off.
                                Globals.user.HZ_InstallationCode = hzUser.HZ_InstallationCode;
                                Globals.user.HZ_FullName = hzUser.HZ_FullName;
                                Globals.user.HZ_Site = hzUser.HZ_Site;
                                Globals.user.HZ_Zone = hzUser.HZ_Zone;
                                Globals.user.HZ_InitialMenu = hzUser.HZ_InitialMenu;

                                var tst = DateTime.UtcNow;
                                // Device UTC minus server UTC; device 12:00 against server 11:45
                                // gives +15 minutes, which is beyond the ten-minute limit either
                                // way and forces a log-off.
                                var diff = tst.Subtract(hzUser.ServerUTCDateTime);
                                if (diff.TotalMinutes > 10 || diff.TotalMinutes < -10)
                                {
                                    _forceLogOff = true;
                                    var msg = Localize.GetString("UTC_Different_Between_Device_And_Server");
                                    // The localized template gets a line break, then the device
                                    // time, then the server time, both formatted as day, short
                                    // month, two-digit year, hours and minutes.
                                    msg = String.Format(msg, Environment.NewLine, tst.ToString("dd-MMM-yy  HH:mm"), hzUser.ServerUTCDateTime.ToString("dd-MMM-yy  HH:mm"));
                                    await Globals.App.MainPage.DisplayAlert("", msg, Localize.GetString("Ok"));
                                    return false;
                                }
                                else
                                    return true;
                            }
                            else
                                return false;
                        }
                    }
                    catch (Exception)
                    {
                        // Network, parsing, header or alert failures inside the client block all
                        // give false and leave _forceLogOff unchanged from the reset above.
                        return false;
                    }
                }
            }
            catch (Exception)
            { }
            // Reached only when the outer block throws, such as when creating the handler fails.
            return false;
        }

        /// <summary>
        /// Checks if site zone is set async.
        /// </summary>
        /// <returns>The if site zone is set async.</returns>
        public async Task<bool> CheckIfSiteZoneIsSetAsync()
        {
            // Both the user's site and zone must be non-blank before any store lookup is made.
            if (string.IsNullOrWhiteSpace(Globals.user.HZ_Site) || string.IsNullOrWhiteSpace(Globals.user.HZ_Zone))
                return false;
            // Stores the first matching site in Globals.site as a side effect, even when the zone
            // check below then fails.
            Globals.site = (await StoreManager.SiteStore.GetSiteByString(Globals.user.HZ_Site)).FirstOrDefault();
            if (Globals.site == null)
                return false;
            var zones = await StoreManager.ZoneStore.GetZoneByString(Globals.user.HZ_Zone);
            // A null or empty zone result means the zone is not set up locally, so the check
            // fails.
            if (zones == null || (zones != null && zones.Count() <= 0))
                return false;
            return true;
        }

        /// <summary>
        /// Calculates the percent.
        /// </summary>
        /// <returns>The percent.</returns>
        /// <param name="taskNum">Task number.</param>
        /// <param name="totalTables">Total tables.</param>
        private bool calcPercent(decimal taskNum, decimal totalTables)
        {
            // The decimal parameters keep the division from truncating to zero before scaling:
            // 33/66 is 0.5, times 100 is 50, then cast to int; the true result is ignored by
            // callers.
            syncPercent = (int)((taskNum / totalTables) * 100);
            return true;
        }
    }
}
