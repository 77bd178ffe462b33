using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using System.Windows.Input;
using Xamarin.Forms;
using MvvmHelpers;
using HazMat.DataObjects;
using HazMat.DataObjects.HelperObjects;
using HazMat.Utils.Helpers;
using HazMatDLL;

namespace HazMat.Clients.Portable
{
    /// <summary>
    /// Screen model of the dispose screen (DISPOSE). Containers are found by zone, by unit or by
    /// batch, listed grouped by waste, and the ones switched on are disposed into the disposal
    /// zone by Dispose_Units. Containers of a campaign that has a password are listed only after
    /// that password is given. Every parameter and choice is kept in the one DisposeUnitObject
    /// that the library receives.
    /// </summary>
    public class DisposeWasteViewModel : ViewModelBase
    {
        public DisposeUnitObject disposeUnits;

        public ObservableRangeCollection<HZP_Zone> Zones { get; } = new ObservableRangeCollection<HZP_Zone>();
        public ObservableRangeCollection<HZP_Zone> DisposalZones { get; } = new ObservableRangeCollection<HZP_Zone>();
        public ObservableRangeCollection<HZP_Batch_Info> Batches { get; } = new ObservableRangeCollection<HZP_Batch_Info>();

        public ObservableRangeCollection<Storage_Xref_Waste> StorageUnits { get; } = new ObservableRangeCollection<Storage_Xref_Waste>();
        public ObservableRangeCollection<GroupedStorageUnitCollection<string, Storage_Xref_Waste>> StorageUnitsGrouped { get; set; } = new ObservableRangeCollection<GroupedStorageUnitCollection<string, Storage_Xref_Waste>>();
        public ObservableRangeCollection<GroupedStorageUnitCollection<string, Storage_Xref_Waste>> StorageUnitsGroupedCopy { get; set; } = new ObservableRangeCollection<GroupedStorageUnitCollection<string, Storage_Xref_Waste>>();

        /// <summary>
        /// The containers found by the last lookup that wait for the campaign password before they
        /// are listed, and the campaign whose password is asked for.
        /// </summary>
        List<Storage_Xref_Waste> containersFound = new List<Storage_Xref_Waste>();
        HZP_Campaigns campaignOfContainersFound;

        /// <summary>
        /// The text that the list is filtered by: a zone, a unit ID or a batch number, as FilterBy
        /// says.
        /// </summary>
        public string Filter { get; set; }

        /// <summary>
        /// "ZONE", "UNIT" or "BATCH"; empty when no mode is chosen.
        /// </summary>
        public string FilterBy { get; set; }

        public DisposeWasteViewModel(INavigation navigation, List<HZP_MobileMenusAppletDetails> appParams) : base(navigation)
        {
            // disposeUnits must exist before SetParams, because every parameter is written into it.
            disposeUnits = new DisposeUnitObject();

            // Every selection mode is offered unless the menu switches it off.
            disposeUnits.gbAllowDisposalByZone = true;
            disposeUnits.gbAllowDisposalByUnit = true;
            disposeUnits.gbAllowDisposealByBatch = true;

            SetParams(appParams);

            // The basic page opened alone from the menu has no tabbed page to load its pickers.
            if (disposeUnits.PARAM_InBasicMode)
                LoadListsAsync(false);
        }

        /// <summary>
        /// Parameter names are trimmed and compared exactly. A flag is true only for the trimmed
        /// value "YES".
        /// </summary>
        void SetParams(List<HZP_MobileMenusAppletDetails> appParams)
        {
            foreach (HZP_MobileMenusAppletDetails p in appParams)
            {
                switch (p.HZ_ParamName.Trim())
                {
                    case "BASICMODE":
                        // The menu reads this one in any letter case to pick the basic page, so
                        // it is read the same way here.
                        disposeUnits.PARAM_InBasicMode = p.HZ_ParamValue.ToUpper().Trim() == "YES";
                        break;
                    case "DISPOSALZONE":
                        disposeUnits.PARAM_DisposalZoneID = p.HZ_ParamValue.Trim();
                        break;
                    case "ALLOWDISPOSALBYZONE":
                        disposeUnits.gbAllowDisposalByZone = p.HZ_ParamValue.Trim() == "YES";
                        break;
                    case "ALLOWDISPOSALBYUNIT":
                        disposeUnits.gbAllowDisposalByUnit = p.HZ_ParamValue.Trim() == "YES";
                        break;
                    case "ALLOWDISPOSALBYBATCH":
                        disposeUnits.gbAllowDisposealByBatch = p.HZ_ParamValue.Trim() == "YES";
                        break;
                    default:
                        break;
                }
            }
        }

        public string FromZone
        {
            get { return disposeUnits.FromZone; }
            set
            {
                if (disposeUnits.FromZone != value)
                {
                    disposeUnits.FromZone = value;
                    OnPropertyChanged();
                }
            }
        }

        public HZP_Zone FromZoneObject
        {
            get { return disposeUnits.FromZoneObject; }
            set
            {
                if (disposeUnits.FromZoneObject != value)
                {
                    disposeUnits.FromZoneObject = value;
                    OnPropertyChanged();
                }
            }
        }

        public HZP_Batch_Info FromBatchObject
        {
            get { return disposeUnits.FromBatchObject; }
            set
            {
                if (disposeUnits.FromBatchObject != value)
                {
                    disposeUnits.FromBatchObject = value;
                    OnPropertyChanged();
                }
            }
        }

        /// <summary>
        /// The zone and the batch whose containers are listed now, so that the page can tell a new
        /// choice from the current one and put the current one back.
        /// </summary>
        public HZP_Zone currentFromZoneObject { get; set; }
        public HZP_Batch_Info currentFromBatchObject { get; set; }

        /// <summary>
        /// The disposal zone. It is the object the library reads, so the confirm text and the
        /// disposal use the same zone.
        /// </summary>
        public HZP_Zone DisposeToZone
        {
            get { return disposeUnits.ToZoneObject; }
            set
            {
                if (disposeUnits.ToZoneObject != value)
                {
                    disposeUnits.ToZoneObject = value;
                    OnPropertyChanged();
                }
            }
        }

        /// <summary>
        /// The containers switched on for disposal, set by the page just before DisposeUnits.
        /// </summary>
        public List<Storage_Xref_Waste> containersToDispose
        {
            get { return disposeUnits.containersToDispose; }
            set { disposeUnits.containersToDispose = value; }
        }

        private bool _promptForCampaignPassword;
        /// <summary>
        /// True while the containers found wait for their campaign's password.
        /// </summary>
        public bool promptForCampaignPassword
        {
            get { return _promptForCampaignPassword; }
            set { SetProperty(ref _promptForCampaignPassword, value, "promptForCampaignPassword"); }
        }

        private string _campaignPassword;
        /// <summary>
        /// The password typed for the campaign of the containers found.
        /// </summary>
        public string CampaignPassword
        {
            get { return _campaignPassword; }
            set { SetProperty(ref _campaignPassword, value, "CampaignPassword"); }
        }

        private int _numberOfContainersSpecified;
        public int NumberOfContainersSpecified
        {
            get { return _numberOfContainersSpecified; }
            set { SetProperty(ref _numberOfContainersSpecified, value, "NumberOfContainersSpecified"); }
        }

        private int _numberOfContainersSelectedForDisposal;
        public int NumberOfContainersSelectedForDisposal
        {
            get { return _numberOfContainersSelectedForDisposal; }
            set { SetProperty(ref _numberOfContainersSelectedForDisposal, value, "NumberOfContainersSelectedForDisposal"); }
        }

        /// <summary>
        /// The containers listed, as last counted by refreshNumberOfContainersSpecified.
        /// </summary>
        public int getNumberOfContainersSpecified()
        {
            return NumberOfContainersSpecified;
        }

        /// <summary>
        /// The containers switched on, as last counted by
        /// refreshNumberOfContainersSelectedForDisposal.
        /// </summary>
        public int getNumberOfContainersSelectedForDisposal()
        {
            return NumberOfContainersSelectedForDisposal;
        }

        public void refreshNumberOfContainersSpecified()
        {
            NumberOfContainersSpecified = StorageUnits.Count;
        }

        /// <summary>
        /// Collapsed groups hold the same container objects as StorageUnits, so counting there
        /// includes them.
        /// </summary>
        public void refreshNumberOfContainersSelectedForDisposal()
        {
            NumberOfContainersSelectedForDisposal = StorageUnits.Count(u => u.IsMoving);
        }

        ICommand loadStorageUntisCommand;
        Task loadingLists;

        /// <summary>
        /// Loads the lists the pickers choose from: the source zones, the disposal zones and the
        /// batches. The parameter asks for a refresh from the server.
        /// </summary>
        public ICommand LoadStorageUntisCommand =>
            loadStorageUntisCommand ?? (loadStorageUntisCommand = new Command<bool>(async (bool force) => await LoadListsAsync(force)));

        /// <summary>
        /// The lists are loaded once, so the objects chosen from them stay the ones the pickers
        /// list; a refresh from the server loads them again.
        /// </summary>
        Task LoadListsAsync(bool force)
        {
            if (force || loadingLists == null)
                loadingLists = ExecuteLoadStorageUntisAsync(force);
            return loadingLists;
        }

        async Task ExecuteLoadStorageUntisAsync(bool force)
        {
            var zoneTypes = (await StoreManager.ZoneTypesStore.GetItemsAsync(force)).ToList();
            var disposalZoneTypes = zoneTypes.Where(t => t.HZ_IsDisposalZone_YN != null && t.HZ_IsDisposalZone_YN.ToUpper().Trim() == "Y").Select(t => t.HZ_ZoneType.ToUpper().Trim()).ToList();
            var otherZoneTypes = zoneTypes.Where(t => t.HZ_IsDisposalZone_YN != null && t.HZ_IsDisposalZone_YN.ToUpper().Trim() == "N").Select(t => t.HZ_ZoneType.ToUpper().Trim()).ToList();

            var zones = await StoreManager.ZoneStore.GetItemsForSiteAsync(Globals.user.HZ_Site);

            Zones.ReplaceRange(zones.Where(z => z.HZ_ZoneType != null && otherZoneTypes.Contains(z.HZ_ZoneType.ToUpper().Trim())).ToList());
            DisposalZones.ReplaceRange(zones.Where(z => z.HZ_ZoneType != null && disposalZoneTypes.Contains(z.HZ_ZoneType.ToUpper().Trim())).ToList());
            Batches.ReplaceRange(await StoreManager.Batch_InfoStore.GetBatchesForSite(Globals.user.HZ_Site, false, force));
        }

        /// <summary>
        /// Selects the disposal zone by its code among the disposal zones of the user's site that
        /// the picker lists. Returns whether it was found; no match clears it.
        /// </summary>
        public async Task<bool> setDisposeZoneByString(string zone)
        {
            await LoadListsAsync(false);
            DisposeToZone = DisposalZones.FirstOrDefault(z => z.HZ_Zone.ToUpper().Trim() == zone.ToUpper().Trim());
            return DisposeToZone != null;
        }

        ICommand filterStorageUnitsCommand;

        public ICommand FilterStorageUntisCommand =>
            filterStorageUnitsCommand ?? (filterStorageUnitsCommand = new Command<bool>(async (bool force) => await ExecuteFilterStorageUnitsAsync(force)));

        /// <summary>
        /// Looks up the containers of Filter as FilterBy says. A zone or a batch replaces the list;
        /// a unit is added to the containers already listed. When a container found belongs to a
        /// campaign with a password, promptForCampaignPassword is set and the containers wait for
        /// addContainersToListOfContainers; otherwise they are listed at once.
        /// </summary>
        public async Task ExecuteFilterStorageUnitsAsync(bool force = false)
        {
            IsBusy = true;
            promptForCampaignPassword = false;
            containersFound = new List<Storage_Xref_Waste>();
            campaignOfContainersFound = null;

            try
            {
                IEnumerable<HZP_Storage_Units> units = new List<HZP_Storage_Units>();

                if (FilterBy == "ZONE")
                {
                    FromZone = Filter;
                    currentFromZoneObject = FromZoneObject;
                    StorageUnits.ReplaceRange(new List<Storage_Xref_Waste>());
                    if (!string.IsNullOrWhiteSpace(Filter))
                        units = await StoreManager.StorageUnitStore.GetStorageUnitsByZone(force, Filter);
                }
                else if (FilterBy == "BATCH")
                {
                    disposeUnits.FromBatch = Filter;
                    currentFromBatchObject = FromBatchObject;
                    StorageUnits.ReplaceRange(new List<Storage_Xref_Waste>());
                    if (!string.IsNullOrWhiteSpace(Filter))
                        units = await StoreManager.StorageUnitStore.GetStorageUnitsByBatch(force, Filter);
                }
                else if (FilterBy == "UNIT")
                {
                    if (!string.IsNullOrWhiteSpace(Filter))
                        units = await StoreManager.StorageUnitStore.GetStorageUnitsByUnit(force, Filter);
                }

                containersFound = await StorageUnitRowsAsync(units);

                // The first container that belongs to a campaign with a password decides the
                // password that is asked for.
                var campaigns = (await StoreManager.CampaignsStore.GetItemsAsync(false)).ToList();
                campaignOfContainersFound = (from unit in containersFound
                                             where !string.IsNullOrWhiteSpace(unit.HZ_Campaign)
                                             from campaign in campaigns
                                             where campaign.HZ_Campaign != null
                                                && campaign.HZ_Campaign.ToUpper().Trim() == unit.HZ_Campaign.ToUpper().Trim()
                                                && !string.IsNullOrWhiteSpace(campaign.HZ_Password)
                                             select campaign).FirstOrDefault();

                if (campaignOfContainersFound != null)
                {
                    CampaignPassword = "";
                    promptForCampaignPassword = true;
                }
                else
                {
                    await addContainersToListOfContainers(disposeUnits.PARAM_InBasicMode);
                }

                SortUnits();
                refreshNumberOfContainersSpecified();
                refreshNumberOfContainersSelectedForDisposal();
            }
            finally
            {
                IsBusy = false;
            }
        }

        /// <summary>
        /// True when the password typed matches the password of the campaign of the containers
        /// found, or when no campaign password is asked for.
        /// </summary>
        public bool validateThePasswordAgainstTheCampaignPassword()
        {
            if (campaignOfContainersFound == null)
                return true;

            return (CampaignPassword ?? "") == campaignOfContainersFound.HZ_Password;
        }

        /// <summary>
        /// Lists the containers found by the last lookup. A container scanned by its unit ID is
        /// switched on, since scanning it is choosing it; so is every container in basic mode,
        /// where there is no list to choose from. Containers of a zone or a batch are otherwise
        /// listed switched off for the user to choose. A container already listed stays once.
        /// The basic page has no list and no Done, so in basic mode the containers found are
        /// disposed at once, after the same confirmation as Done.
        /// </summary>
        public async Task addContainersToListOfContainers(bool inBasicMode)
        {
            if (inBasicMode && containersFound.Any() && DisposeToZone == null)
            {
                containersFound = new List<Storage_Xref_Waste>();
                await Globals.App.MainPage.DisplayAlert("", Localize.GetString("MSG_Disposal_Zone_Required"), Localize.GetString("Ok"));
                return;
            }

            foreach (Storage_Xref_Waste unit in containersFound)
            {
                unit.IsMoving = inBasicMode || FilterBy == "UNIT";
            }

            var units = StorageUnits.Concat(containersFound).DistinctBy(u => u.HZ_Unit.ToUpper().Trim()).ToList();
            StorageUnits.ReplaceRange(units);
            containersFound = new List<Storage_Xref_Waste>();

            SortUnits();
            refreshNumberOfContainersSpecified();
            refreshNumberOfContainersSelectedForDisposal();

            if (inBasicMode && StorageUnits.Any())
                await DisposeListedContainersAsync();
        }

        /// <summary>
        /// Basic mode: disposes every listed container into DisposeToZone once the user confirms,
        /// shows the library's messages, then empties the list and syncs.
        /// </summary>
        async Task DisposeListedContainersAsync()
        {
            containersToDispose = StorageUnits.Where(u => u.IsMoving).ToList();

            var confirm = string.Format(Localize.GetString("Dispose_X_Unit_in_Zone_Y"), containersToDispose.Count, DisposeToZone.HZ_Description);
            if (!await Globals.App.MainPage.DisplayAlert("", confirm, Localize.GetString("Yes"), Localize.GetString("No")))
                return;

            foreach (var msg in await DisposeUnits())
                await Globals.App.MainPage.DisplayAlert("", msg.Message, Localize.GetString("Ok"));

            StorageUnits.ReplaceRange(new List<Storage_Xref_Waste>());
            SortUnits();
            refreshNumberOfContainersSpecified();
            refreshNumberOfContainersSelectedForDisposal();
            SyncCreated();
        }

        /// <summary>
        /// Groups the listed containers by waste for the list and its copy.
        /// </summary>
        public void SortUnits()
        {
            StorageUnitsGrouped.ReplaceRange(StorageUnits.FilterAndGroupByWaste());
            StorageUnitsGroupedCopy.ReplaceRange(StorageUnits.FilterAndGroupByWaste());
        }

        /// <summary>
        /// Disposes containersToDispose into DisposeToZone for the signed-in user and returns the
        /// library's messages. The disposal method stays the object's default, by storage unit,
        /// so exactly the containers switched on are disposed, whichever mode listed them.
        /// </summary>
        public async Task<List<Msg_Action>> DisposeUnits()
        {
            try
            {
                Dispose_Units dll = new Dispose_Units();
                return await dll.DisposeUnits(disposeUnits, Globals.user);
            }
            catch (Exception Ex)
            {
                var errorMsgs = new List<Msg_Action>();
                errorMsgs.Add(new Msg_Action() { Style = (int)HazMat.Utils.Helpers.eMSG_STYLE.MSG_MODAL_WINDOW_STYLE, Type = (int)HazMat.Utils.Helpers.eMSG_TYPE.MSG_ERROR, Message = "Exception within [DisposeWasteViewModel.DisposeUnits()]. Ex = " + Ex.Message });
                return errorMsgs;
            }
        }

        /// <summary>
        /// This is async void, so callers cannot await it. The stores sync one after another: the
        /// next IDs (the disposition ID), the units and tracked items, the history rows, the
        /// on-site disposition and the archived units and tracked items.
        /// </summary>
        public async void SyncCreated()
        {
            var connection = DependencyService.Get<IConnection>(DependencyFetchTarget.GlobalInstance);
            if (Globals.AutoSyncAfterTrans_YN == "Y")
            {
                // Sync runs on any connection that is not cellular. On cellular it runs only when
                // AllowSyncOnCellular_YN is "Y".
                if ((Globals.AllowSyncOnCellular_YN == "Y" && connection.ActiveConnectionType() == ConnectionTypes.Cellular) || (connection.ActiveConnectionType() != ConnectionTypes.Cellular))
                {
                    await StoreManager.Client_NextIDsStore.SyncAsync();
                    await StoreManager.StorageUnitStore.SyncAsync();
                    await StoreManager.TrackingidStore.SyncAsync();
                    await StoreManager.SystemHistoryStore.SyncAsync();
                    await StoreManager.OnSite_DispositionStore.SyncAsync();
                    await StoreManager.StorageUnitHistoryStore.SyncAsync();
                    await StoreManager.TrackingIDHistoryStore.SyncAsync();
                }
            }
        }
    }
}
