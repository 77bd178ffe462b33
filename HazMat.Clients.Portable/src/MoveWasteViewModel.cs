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
    /// Screen model of the move screen (HZ1006). The units to move are found by batch, by unit or
    /// by source zone, listed grouped by waste, and the ones switched on are moved to the target
    /// zone by Move_Units. Every parameter and choice is kept in the one MoveUnitObject that the
    /// library receives.
    /// </summary>
    public class MoveWasteViewModel : ViewModelBase
    {
        public MoveUnitObject moveUnits;

        public ObservableRangeCollection<HZP_Zone> Zones { get; } = new ObservableRangeCollection<HZP_Zone>();
        public ObservableRangeCollection<HZP_Batch_Info> Batches { get; } = new ObservableRangeCollection<HZP_Batch_Info>();

        public ObservableRangeCollection<Storage_Xref_Waste> StorageUnits { get; } = new ObservableRangeCollection<Storage_Xref_Waste>();
        public ObservableRangeCollection<GroupedStorageUnitCollection<string, Storage_Xref_Waste>> StorageUnitsGrouped { get; set; } = new ObservableRangeCollection<GroupedStorageUnitCollection<string, Storage_Xref_Waste>>();
        public ObservableRangeCollection<GroupedStorageUnitCollection<string, Storage_Xref_Waste>> StorageUnitsGroupedCopy { get; set; } = new ObservableRangeCollection<GroupedStorageUnitCollection<string, Storage_Xref_Waste>>();

        /// <summary>
        /// The text that the list is filtered by: a batch number, a unit ID or a zone, as FilterBy
        /// says.
        /// </summary>
        public string Filter { get; set; }

        /// <summary>
        /// 0 is by batch, 1 is by unit and 2 is by source zone, the order of the page's selector.
        /// </summary>
        public int FilterBy { get; set; }

        public MoveWasteViewModel(INavigation navigation, List<HZP_MobileMenusAppletDetails> appParams) : base(navigation)
        {
            // moveUnits must exist before SetParams, because every parameter is written into it.
            moveUnits = new MoveUnitObject();
            SetParams(appParams);
        }

        /// <summary>
        /// Parameter names are trimmed and compared exactly. A flag is true only for the trimmed
        /// value "YES"; a parameter that is absent leaves the flag false.
        /// </summary>
        void SetParams(List<HZP_MobileMenusAppletDetails> appParams)
        {
            foreach (HZP_MobileMenusAppletDetails p in appParams)
            {
                switch (p.HZ_ParamName.Trim())
                {
                    case "DEFAULTTOUNITORZONE":
                        // "B", "U" or "Z" preselects batch, unit or zone on the page.
                        moveUnits.gsDefaultToUnitOrZone = p.HZ_ParamValue.Trim().ToUpper();
                        break;
                    case "DEVICENAMEISFROMZONE":
                        moveUnits.gbDeviceNameIsFromZone = p.HZ_ParamValue.Trim() == "YES";
                        break;
                    case "DEVICENAMEISTOZONE":
                        moveUnits.gbDeviceNameIsToZone = p.HZ_ParamValue.Trim() == "YES";
                        break;
                    case "TOZONELABELTEXT":
                        moveUnits.gsToZoneLabelText = p.HZ_ParamValue.Trim();
                        break;
                    case "RESETUSERONENTRY":
                        moveUnits.gbResetUserOnEntry = p.HZ_ParamValue.Trim() == "YES";
                        break;
                    case "MOVEUSERWITHUNIT":
                        moveUnits.gbMoveUserWithUnit = p.HZ_ParamValue.Trim() == "YES";
                        break;
                    case "DISPOSALROUTECHECK":
                        moveUnits.gbDisposalRouteCheck = p.HZ_ParamValue.Trim() == "YES";
                        break;
                    case "UNITISCLEAN":
                        moveUnits.gbUnitIsClean = p.HZ_ParamValue.Trim() == "YES";
                        break;
                    case "UNITISEMPTY":
                        moveUnits.gbUnitIsEmpty = p.HZ_ParamValue.Trim() == "YES";
                        break;
                    case "RESETEMPTYUNITS":
                        moveUnits.PARAM_ResetEmptyUnits = p.HZ_ParamValue.Trim() == "YES";
                        break;
                    case "STARTCOMPLIANCECLOCKIFRESETTING":
                        moveUnits.PARAM_StartComplianceClockIfResetting = p.HZ_ParamValue.Trim() == "YES";
                        break;
                    case "SetWasteDateReceived":
                        moveUnits.gbSetWasteDateReceived = p.HZ_ParamValue.Trim() == "YES";
                        break;
                    default:
                        break;
                }
            }
        }

        public string UnitToMove
        {
            get { return moveUnits.UnitToMove; }
            set
            {
                if (moveUnits.UnitToMove != value)
                {
                    moveUnits.UnitToMove = value;
                    OnPropertyChanged();
                }
            }
        }

        public HZP_Zone FromZoneObject
        {
            get { return moveUnits.FromZoneObject; }
            set
            {
                if (moveUnits.FromZoneObject != value)
                {
                    moveUnits.FromZoneObject = value;
                    OnPropertyChanged();
                }
            }
        }

        /// <summary>
        /// The zone the units are moved to. It is the object the library reads, so the confirm
        /// text and the move use the same zone.
        /// </summary>
        public HZP_Zone ToZoneObject
        {
            get { return moveUnits.ToZoneObject; }
            set
            {
                if (moveUnits.ToZoneObject != value)
                {
                    moveUnits.ToZoneObject = value;
                    OnPropertyChanged();
                }
            }
        }

        /// <summary>
        /// The units switched on for the move, set by the page just before MoveUnits.
        /// </summary>
        public List<Storage_Xref_Waste> MovedUnits
        {
            get { return moveUnits.movedUnits; }
            set { moveUnits.movedUnits = value; }
        }

        private DateTime? dateTimeShipped;
        /// <summary>
        /// Set by a unit lookup when the unit found is recorded as shipped; null otherwise.
        /// </summary>
        public DateTime? DateTimeShipped
        {
            get { return dateTimeShipped; }
            set { SetProperty(ref dateTimeShipped, value, "DateTimeShipped"); }
        }

        private bool noSessionsFound;
        /// <summary>
        /// True when a unit lookup found no unit.
        /// </summary>
        public bool NoSessionsFound
        {
            get { return noSessionsFound; }
            set { SetProperty(ref noSessionsFound, value, "NoSessionsFound"); }
        }

        ICommand loadPickersCommand;

        /// <summary>
        /// Loads the zone and batch lists of the pickers. The parameter asks for a refresh from the
        /// server.
        /// </summary>
        public ICommand LoadPickersCommand =>
            loadPickersCommand ?? (loadPickersCommand = new Command<bool>(async (bool force) => await ExecuteLoadPickersAsync(force)));

        async Task ExecuteLoadPickersAsync(bool force)
        {
            Zones.ReplaceRange(await getNonDisposalZones());
            Batches.ReplaceRange(await StoreManager.Batch_InfoStore.GetBatchesForSite(Globals.user.HZ_Site, false, force));
        }

        /// <summary>
        /// The zones of the user's site whose zone type is not a disposal type. Units are moved
        /// between these; disposal zones are reached through the dispose screen.
        /// </summary>
        public async Task<IEnumerable<HZP_Zone>> getNonDisposalZones()
        {
            var zoneTypes = (await StoreManager.ZoneTypesStore.GetNonDisposalZoneTypes())
                .Select(t => t.HZ_ZoneType.ToUpper().Trim()).ToList();
            var zones = await StoreManager.ZoneStore.GetItemsForSiteAsync(Globals.user.HZ_Site);

            return zones.Where(z => z.HZ_ZoneType != null && zoneTypes.Contains(z.HZ_ZoneType.ToUpper().Trim())).ToList();
        }

        /// <summary>
        /// Selects the source zone by its code in the user's site. Returns whether it was found;
        /// no match clears it.
        /// </summary>
        public async Task<bool> setFromZoneByString(string zone)
        {
            FromZoneObject = (await StoreManager.ZoneStore.GetZoneByString(zone)).FirstOrDefault();
            return FromZoneObject != null;
        }

        /// <summary>
        /// Selects the target zone by its code in the user's site. Returns whether it was found;
        /// no match clears it.
        /// </summary>
        public async Task<bool> setToZoneByString(string zone)
        {
            ToZoneObject = (await StoreManager.ZoneStore.GetZoneByString(zone)).FirstOrDefault();
            return ToZoneObject != null;
        }

        ICommand filterStorageUnitsCommand;

        public ICommand FilterStorageUntisCommand =>
            filterStorageUnitsCommand ?? (filterStorageUnitsCommand = new Command<bool>(async (bool force) => await ExecuteFilterStorageUnitsAsync(force)));

        /// <summary>
        /// Fills the list from Filter as FilterBy says. A batch or a zone replaces the list with
        /// its units, none of them switched on. A unit is added to the units already listed and
        /// switched on, since scanning it is choosing it; a unit recorded as shipped is not added
        /// and only sets DateTimeShipped, and an unknown unit sets NoSessionsFound. An empty
        /// Filter empties the list in batch and zone mode.
        /// </summary>
        public async Task ExecuteFilterStorageUnitsAsync(bool force = false)
        {
            IsBusy = true;
            NoSessionsFound = false;
            DateTimeShipped = null;

            try
            {
                if (FilterBy == 1)
                {
                    if (!string.IsNullOrWhiteSpace(Filter))
                    {
                        UnitToMove = Filter;
                        var unit = (await StoreManager.StorageUnitStore.GetStorageUnitsByUnit(force, Filter)).FirstOrDefault();

                        if (unit == null)
                        {
                            NoSessionsFound = true;
                        }
                        else if (unit.HZ_DateTimeShipped.HasValue)
                        {
                            DateTimeShipped = unit.HZ_DateTimeShipped;
                        }
                        else
                        {
                            var found = await getStorageUnitsXrefWaste(new List<HZP_Storage_Units> { unit }, true);
                            // A unit scanned twice stays in the list once.
                            var units = StorageUnits.Concat(found).DistinctBy(u => u.HZ_Unit.ToUpper().Trim()).ToList();
                            StorageUnits.ReplaceRange(units);
                        }
                    }
                }
                else if (string.IsNullOrWhiteSpace(Filter))
                {
                    StorageUnits.ReplaceRange(new List<Storage_Xref_Waste>());
                }
                else if (FilterBy == 2)
                {
                    StorageUnits.ReplaceRange(await getStorageUnitsXrefWaste(await StoreManager.StorageUnitStore.GetStorageUnitsByZone(force, Filter), false));
                }
                else if (FilterBy == 0)
                {
                    StorageUnits.ReplaceRange(await getStorageUnitsXrefWaste(await StoreManager.StorageUnitStore.GetStorageUnitsByBatch(force, Filter), false));
                }

                SortUnits();
            }
            finally
            {
                IsBusy = false;
            }
        }

        /// <summary>
        /// The units as list rows, switched on or off.
        /// </summary>
        async Task<List<Storage_Xref_Waste>> getStorageUnitsXrefWaste(IEnumerable<HZP_Storage_Units> units, bool isMoving)
        {
            var rows = await StorageUnitRowsAsync(units);
            rows.ForEach(r => r.IsMoving = isMoving);
            return rows;
        }

        /// <summary>
        /// Groups the listed units by waste for the list and its copy.
        /// </summary>
        public void SortUnits()
        {
            StorageUnitsGrouped.ReplaceRange(StorageUnits.FilterAndGroupByWaste());
            StorageUnitsGroupedCopy.ReplaceRange(StorageUnits.FilterAndGroupByWaste());
        }

        /// <summary>
        /// Moves MovedUnits to ToZoneObject for the signed-in user and returns the library's
        /// messages; a message of Type 0 means every unit moved. When the menu asks for it, the
        /// tracked items of each unit that moved get their received dates, if not set already.
        /// </summary>
        public async Task<List<Msg_Action>> MoveUnits()
        {
            try
            {
                Move_Units dll = new Move_Units();
                List<Msg_Action> messages = await dll.MoveUnits(moveUnits, Globals.user);

                if (moveUnits.gbSetWasteDateReceived)
                {
                    // Units named by a failure message did not move, or not completely.
                    var failed = messages.Where(m => m.Type != 0 && m.ErrorTargetID != null).Select(m => m.ErrorTargetID).ToList();
                    foreach (Storage_Xref_Waste unit in moveUnits.movedUnits.Where(u => !failed.Contains(u.HZ_Unit)))
                    {
                        cRetval retval = await dll.TrackingID_SetDateReceivedIfNotSetAlready(unit.HZ_Unit);
                        if (!retval.IsValid())
                        {
                            messages.Add(new Msg_Action() { Style = (int)HazMat.Utils.Helpers.eMSG_STYLE.MSG_MODAL_WINDOW_STYLE, Type = (int)HazMat.Utils.Helpers.eMSG_TYPE.MSG_ERROR, ErrorTargetID = unit.HZ_Unit, Message = retval.Message });
                        }
                    }
                }

                return messages;
            }
            catch (Exception Ex)
            {
                var errorMsgs = new List<Msg_Action>();
                errorMsgs.Add(new Msg_Action() { Style = (int)HazMat.Utils.Helpers.eMSG_STYLE.MSG_MODAL_WINDOW_STYLE, Type = (int)HazMat.Utils.Helpers.eMSG_TYPE.MSG_ERROR, Message = "Exception within [MoveWasteViewModel.MoveUnits()]. Ex = " + Ex.Message });
                return errorMsgs;
            }
        }

        /// <summary>
        /// This is async void, so callers cannot await it. The three stores sync one after another:
        /// storage units, then tracking IDs, then system history.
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
                    await StoreManager.StorageUnitStore.SyncAsync();
                    await StoreManager.TrackingidStore.SyncAsync();
                    await StoreManager.SystemHistoryStore.SyncAsync();
                }
            }
        }
    }
}
