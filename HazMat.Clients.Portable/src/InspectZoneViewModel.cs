using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Threading.Tasks;
using System.Windows.Input;
using MvvmHelpers;
using Xamarin.Forms;
using HazMat.DataObjects;
using HazMat.DataObjects.HelperObjects;
using HazMat.Utils.Helpers;
using HazMatDLL;

namespace HazMat.Clients.Portable
{
    /// <summary>
    /// The weekly inspection of one zone (applet SELRIZA_INSPECTZONE). The zone list holds the
    /// zones of the user's site not yet inspected (or not finished) this week; the units of the
    /// chosen zone are split into the conforming or not yet inspected ones (ZoneUnits) and the
    /// ones whose inspection this week found them non-conforming (NonConformingUnits). Each unit
    /// is inspected on the detail pages, which save its result record; completing the zone marks
    /// the week's zone header finished through ZoneInspection.RecordInspection.
    /// </summary>
    public class InspectZoneViewModel : ViewModelBase
    {
        public ObservableRangeCollection<HZP_Zone> Zones { get; } = new ObservableRangeCollection<HZP_Zone>();
        public ObservableRangeCollection<Storage_Xref_Waste> ZoneUnits { get; } = new ObservableRangeCollection<Storage_Xref_Waste>();
        public ObservableRangeCollection<Storage_Xref_Waste> NonConformingUnits { get; } = new ObservableRangeCollection<Storage_Xref_Waste>();
        public ObservableRangeCollection<HZP_SELRIZA_Inspection_Results> InspectedUnitsResults { get; } = new ObservableRangeCollection<HZP_SELRIZA_Inspection_Results>();

        public InspectZoneViewModel(INavigation navigation, List<HZP_MobileMenusAppletDetails> appParams) : base(navigation)
        {
            // The pages set the week themselves as well; this is the same rule (weeks start on
            // Monday, week 1 is the first with four days of the new year).
            WeekOfYear = (short)CultureInfo.CurrentCulture.Calendar.GetWeekOfYear(DateTime.Now, CalendarWeekRule.FirstFourDayWeek, DayOfWeek.Monday);
        }

        short? _WeekOfYear;
        public short? WeekOfYear
        {
            get { return _WeekOfYear; }
            set
            {
                if (_WeekOfYear != value)
                {
                    _WeekOfYear = value;
                    OnPropertyChanged();
                }
            }
        }

        /// <summary>
        /// The year the inspection rows are written for.
        /// </summary>
        string Year
        {
            get { return DateTime.Now.Year.ToString(); }
        }

        HZP_Zone _Zone;
        /// <summary>
        /// The zone being inspected; null while none is chosen.
        /// </summary>
        public HZP_Zone Zone
        {
            get { return _Zone; }
            set
            {
                if (_Zone != value)
                {
                    _Zone = value;
                    OnPropertyChanged();
                }
            }
        }

        #region Zone list filters (the "Inspection zones" and "Mandatory" switches, the Not started / Not finished choice)

        bool _OnlyInspectionZones;
        /// <summary>
        /// Lists only the zones flagged to be inspected.
        /// </summary>
        public bool OnlyInspectionZones
        {
            get { return _OnlyInspectionZones; }
            set
            {
                if (_OnlyInspectionZones != value)
                {
                    _OnlyInspectionZones = value;
                    OnPropertyChanged();
                }
            }
        }

        bool _MandatoryZones;
        /// <summary>
        /// Lists only the zones whose inspection is mandatory.
        /// </summary>
        public bool MandatoryZones
        {
            get { return _MandatoryZones; }
            set
            {
                if (_MandatoryZones != value)
                {
                    _MandatoryZones = value;
                    OnPropertyChanged();
                }
            }
        }

        int _InspectionStatus;
        /// <summary>
        /// 0 lists the zones whose inspection has not started this week, 1 those started but not
        /// finished (the index of the Not started / Not finished choice).
        /// </summary>
        public int InspectionStatus
        {
            get { return _InspectionStatus; }
            set
            {
                if (_InspectionStatus != value)
                {
                    _InspectionStatus = value;
                    OnPropertyChanged();
                }
            }
        }

        #endregion

        /// <summary>
        /// "" when the unit exists in the user's site and is not shipped; otherwise the library's
        /// message saying why not.
        /// </summary>
        public async Task<string> UnitExists(string UnitID)
        {
            cRetval retval = await cUnit.ExistsAsync(UnitID);
            if (!retval.IsValid())
            {
                return retval.Message;
            }
            return "";
        }

        /// <summary>
        /// Gets the unit ready for its inspection in the chosen zone. Returns "" when the unit
        /// already has an inspection record this week, "~" when a new record was made for it,
        /// a question ending in "#" when the unit stands in another zone (asked again with
        /// OverrideZone true, the unit is taken into this zone's inspection), or an error message.
        /// </summary>
        public async Task<string> AddNonComplientUnit(string UnitID, bool OverrideZone)
        {
            if (Zone == null)
            {
                return Localize.GetString("Please_Select_Zone");
            }

            string unitID = UnitID.ToUpper().Trim();

            if (InspectedUnitsResults.Any(r => r.HZ_Unit.ToUpper().Trim() == unitID))
            {
                return "";
            }

            Storage_Xref_Waste unit = ZoneUnits.Where(u => u.HZ_Unit.ToUpper().Trim() == unitID).FirstOrDefault();
            if (unit == null)
            {
                HZP_Storage_Units storageUnit = (await StoreManager.StorageUnitStore.GetStorageUnitsByUnit(false, unitID, false)).FirstOrDefault();
                if (storageUnit == null)
                {
                    return Localize.GetString("Storage_Unit_does_not_exist");
                }

                // A unit standing in another zone is only taken in when the user agrees.
                if (!OverrideZone && (storageUnit.HZ_Zone ?? "").ToUpper().Trim() != Zone.HZ_Zone.ToUpper().Trim())
                {
                    return string.Format(Localize.GetString("Unit_X_is_in_Zone_Y_Inspect_it_with_Zone_Z"), storageUnit.HZ_Unit, storageUnit.HZ_Zone, Zone.HZ_Description) + "#";
                }

                unit = (await getStorageXrefWaste(new List<HZP_Storage_Units> { storageUnit }, false)).FirstOrDefault();
                ZoneUnits.Add(unit);
            }

            HZP_SELRIZA_Inspection_Results newRecord = new HZP_SELRIZA_Inspection_Results()
            {
                HZ_InstallationCode = Globals.user.HZ_InstallationCode,
                HZ_Year = Year,
                HZ_WeekOfYear = WeekOfYear,
                HZ_Unit = unit.HZ_Unit,
                HZ_Site = Globals.user.HZ_Site,
                HZ_Zone = Zone.HZ_Zone,
                HZ_DateOfInspection = DateTime.UtcNow,
                HZ_IsHazWaste_YN = unit.HZ_IsHazardous == "Y" ? "Y" : "N",
                HZ_Waste = unit.HZ_Waste,
                HZ_UnitType = unit.HZ_UnitType,
                HZ_DateTimeCompliance = unit.HZ_DateTimeCompliance,
                HZ_InspectedBy = Globals.user.HZ_User
            };
            InspectedUnitsResults.Add(newRecord);

            return "~";
        }

        /// <summary>
        /// Completes the zone's inspection for the week: the units' results are already saved by
        /// the detail pages, so only the week's zone header is made (when missing) and marked
        /// finished. Type 0 in the returned messages means success.
        /// </summary>
        public async Task<List<Msg_Action>> SaveInspection()
        {
            List<Msg_Action> ret = new List<Msg_Action>();

            if (Zone == null)
            {
                ret.Add(new Msg_Action() { Style = (int)AlertStyle.Error, Type = (int)MessageType.Client, Message = Localize.GetString("Please_Select_Zone") });
                return ret;
            }

            try
            {
                // RecordInspection reads the year, week, site, zone and inspector of the header
                // from the first record.
                HZP_SELRIZA_Inspection_Results zoneRecord = new HZP_SELRIZA_Inspection_Results()
                {
                    HZ_InstallationCode = Globals.user.HZ_InstallationCode,
                    HZ_Year = Year,
                    HZ_WeekOfYear = WeekOfYear,
                    HZ_Site = Globals.user.HZ_Site,
                    HZ_Zone = Zone.HZ_Zone,
                    HZ_InspectedBy = Globals.user.HZ_User
                };

                ZoneInspection dll = new ZoneInspection();
                return await dll.RecordInspection(new List<HZP_SELRIZA_Inspection_Results> { zoneRecord }, Globals.user, true, false);
            }
            catch (Exception ex)
            {
                ret.Add(new Msg_Action() { Style = (int)AlertStyle.Error, Type = (int)MessageType.Client, Message = "Exception within [InspectZoneViewModel.SaveInspection()]. Ex = " + ex.Message });
                return ret;
            }
        }

        /// <summary>
        /// Discards the zone's inspection for the week: its unit results and its unfinished
        /// header are deleted, so the zone counts as not started again.
        /// </summary>
        public async Task DeleteInspectionResults()
        {
            foreach (HZP_SELRIZA_Inspection_Results record in InspectedUnitsResults.ToList())
            {
                await removeResultRecord(record);
            }
            InspectedUnitsResults.Clear();

            if (Zone != null)
            {
                try
                {
                    HZP_SELRIZA_Inspection_Results_Header header = await StoreManager.Inspection_Results_HeaderStore.GetZoneRecord(Zone.HZ_Zone, WeekOfYear ?? 0, Year);
                    if (header != null && header.HZ_FinishedDate == null)
                    {
                        await StoreManager.Inspection_Results_HeaderStore.RemoveAsync(header);
                    }
                }
                catch (Exception)
                {
                }
            }

            ExecuteSortUnits();
        }

        /// <summary>
        /// Deletes the unit's inspection record of the week, so the unit goes back among the units
        /// still to inspect.
        /// </summary>
        public async Task RemoveInspectionRecords(string UnitID)
        {
            string unitID = UnitID.ToUpper().Trim();
            foreach (HZP_SELRIZA_Inspection_Results record in InspectedUnitsResults.Where(r => r.HZ_Unit.ToUpper().Trim() == unitID).ToList())
            {
                await removeResultRecord(record);
                InspectedUnitsResults.Remove(record);
            }

            ExecuteSortUnits();
        }

        async Task removeResultRecord(HZP_SELRIZA_Inspection_Results record)
        {
            try
            {
                // A record made for a unit but never saved is not in the table; nothing to delete.
                await StoreManager.Inspection_ResultsStore.RemoveAsync(record);
            }
            catch (Exception)
            {
            }
        }

        /// <summary>
        /// Empties the unit lists and reads the zone list again, so a zone just completed leaves
        /// the list of zones to inspect.
        /// </summary>
        public void ClearLists()
        {
            ZoneUnits.Clear();
            NonConformingUnits.Clear();
            InspectedUnitsResults.Clear();
            ExecuteLoadInspectionZoneStatus();
        }

        /// <summary>
        /// This is async void, so callers cannot await it. It pushes what the inspection wrote:
        /// results, zone headers, units (last seen, quantities), tracked items and history.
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
                    await StoreManager.Inspection_Results_HeaderStore.SyncAsync();
                    await StoreManager.Inspection_ResultsStore.SyncAsync();
                    await StoreManager.StorageUnitStore.SyncAsync();
                    await StoreManager.TrackingidStore.SyncAsync();
                    await StoreManager.SystemHistoryStore.SyncAsync();
                }
            }
        }

        #region Commands

        ICommand loadAllCommand;
        public ICommand LoadAllCommand
        {
            get { return loadAllCommand ?? (loadAllCommand = new Command<bool>(async (force) => await ExecuteLoadAllCommandAsync(force))); }
        }

        /// <summary>
        /// Loads the zone list, and the units of the chosen zone if there is one. Returns false
        /// only when a load is already running.
        /// </summary>
        public async Task<bool> ExecuteLoadAllCommandAsync(bool force = false)
        {
            if (IsBusy)
                return false;

            try
            {
                IsBusy = true;
                ExecuteLoadInspectionZoneStatus();
                await ExecuteLoadAllUnitsForZoneAsync(force);
            }
            catch (Exception)
            {
            }
            finally
            {
                IsBusy = false;
            }
            return true;
        }

        ICommand loadInspectionZoneStatus;
        public ICommand LoadInspectionZoneStatus
        {
            get { return loadInspectionZoneStatus ?? (loadInspectionZoneStatus = new Command<bool>((force) => ExecuteLoadInspectionZoneStatus())); }
        }

        /// <summary>
        /// Reads the zones of the user's site for the week with the current filters. The chosen
        /// zone is kept; when the list holds it, it is pointed at the list's copy so a picker can
        /// show it.
        /// </summary>
        void ExecuteLoadInspectionZoneStatus()
        {
            List<HZP_Zone> zones = new List<HZP_Zone>();
            cRetval retval = cZone.GetZonesNotInspectedThisWeek(Year, Globals.user.HZ_Site, WeekOfYear ?? 0, InspectionStatus, OnlyInspectionZones, MandatoryZones, ref zones);
            if (!retval.IsValid() || zones == null)
            {
                zones = new List<HZP_Zone>();
            }
            Zones.ReplaceRange(zones);

            if (Zone != null)
            {
                HZP_Zone listed = Zones.Where(z => z.HZ_Zone.ToUpper().Trim() == Zone.HZ_Zone.ToUpper().Trim()).FirstOrDefault();
                if (listed != null)
                    Zone = listed;
            }
        }

        ICommand loadAllUnitsForZoneCommand;
        public ICommand LoadAllUnitsForZoneCommand
        {
            get { return loadAllUnitsForZoneCommand ?? (loadAllUnitsForZoneCommand = new Command<bool>(async (force) => await ExecuteLoadAllUnitsForZoneAsync(force))); }
        }

        /// <summary>
        /// Reads the chosen zone's units and this week's inspection records of the zone, and
        /// sorts the units into the two lists. Units inspected with the zone but standing
        /// elsewhere are read as well. With no zone the lists are emptied.
        /// </summary>
        public async Task ExecuteLoadAllUnitsForZoneAsync(bool force)
        {
            if (Zone == null)
            {
                ZoneUnits.Clear();
                NonConformingUnits.Clear();
                InspectedUnitsResults.Clear();
                return;
            }

            string zone = Zone.HZ_Zone.ToUpper().Trim();
            string site = Globals.user.HZ_Site.ToUpper().Trim();

            List<HZP_SELRIZA_Inspection_Results> results = (await StoreManager.Inspection_ResultsStore.GetItemsAsync(false))
                .Where(r => r.HZ_WeekOfYear == WeekOfYear && r.HZ_Year == Year
                            && (r.HZ_Zone ?? "").ToUpper().Trim() == zone
                            && (r.HZ_Site ?? "").ToUpper().Trim() == site
                            && r.HZ_Unit != null)
                .ToList();

            List<HZP_Storage_Units> units = (await StoreManager.StorageUnitStore.GetStorageUnitsByZone(force, zone)).ToList();
            foreach (HZP_SELRIZA_Inspection_Results result in results)
            {
                if (!units.Any(u => u.HZ_Unit.ToUpper().Trim() == result.HZ_Unit.ToUpper().Trim()))
                {
                    HZP_Storage_Units other = (await StoreManager.StorageUnitStore.GetStorageUnitsByUnit(false, result.HZ_Unit, false)).FirstOrDefault();
                    if (other != null)
                        units.Add(other);
                }
            }

            List<Storage_Xref_Waste> zoneUnits = await getStorageXrefWaste(units, force);

            InspectedUnitsResults.ReplaceRange(results);
            ZoneUnits.ReplaceRange(zoneUnits);
            NonConformingUnits.Clear();
            ExecuteSortUnits();
        }

        ICommand sortUnitsCommand;
        public ICommand SortUnitsCommand
        {
            get { return sortUnitsCommand ?? (sortUnitsCommand = new Command<bool>((force) => ExecuteSortUnits())); }
        }

        /// <summary>
        /// Puts every unit whose record this week says non-conforming into NonConformingUnits and
        /// every other unit into ZoneUnits, each ordered by unit.
        /// </summary>
        void ExecuteSortUnits()
        {
            List<string> nonConforming = InspectedUnitsResults.Where(r => r.HZ_Conforming_YN == "N").Select(r => r.HZ_Unit.ToUpper().Trim()).ToList();
            List<Storage_Xref_Waste> all = ZoneUnits.Concat(NonConformingUnits).ToList();

            ZoneUnits.ReplaceRange(all.Where(u => !nonConforming.Contains(u.HZ_Unit.ToUpper().Trim())).OrderBy(u => u.HZ_Unit).ToList());
            NonConformingUnits.ReplaceRange(all.Where(u => nonConforming.Contains(u.HZ_Unit.ToUpper().Trim())).OrderBy(u => u.HZ_Unit).ToList());
        }

        #endregion

        /// <summary>
        /// One row per unit with its last waste (description, hazardous flag), its type's
        /// description and the sum of its tracked items' quantities (0 for an empty unit) with
        /// their unit of measure.
        /// </summary>
        async Task<List<Storage_Xref_Waste>> getStorageXrefWaste(List<HZP_Storage_Units> units, bool force)
        {
            if (units.Count == 0)
                return new List<Storage_Xref_Waste>();

            List<HZP_Waste_Master> wasteMasters = (await StoreManager.WasteMasterStore.GetWasteProfilesForContainersLastWasteIDs(units)).ToList();
            List<HZP_Storage_Unit_Types> unitTypes = (await StoreManager.StorageUnitTypeStore.GetItemsAsync(false)).ToList();
            List<HZP_TrackingID> trackingIDs = (await StoreManager.TrackingidStore.GetTrackingidsForStorageUnits(units, force)).ToList();

            return (from unit in units
                    join w in wasteMasters on (unit.HZ_LastWaste ?? "").ToUpper().Trim() equals w.HZ_Waste.ToUpper().Trim() into gw
                    from waste in gw.DefaultIfEmpty()
                    join t in unitTypes on (unit.HZ_UnitType ?? "").ToUpper().Trim() equals t.HZ_UnitType.ToUpper().Trim() into gt
                    from unitType in gt.DefaultIfEmpty()
                    let items = trackingIDs.Where(t => t.HZ_Unit != null && t.HZ_Unit.ToUpper().Trim() == unit.HZ_Unit.ToUpper().Trim()).ToList()
                    let qty = items.Sum(t => t.HZ_Qty ?? 0)
                    let uom = items.Select(t => t.HZ_OriginalUOM).FirstOrDefault()
                    select new Storage_Xref_Waste()
                    {
                        HZ_InstallationCode = unit.HZ_InstallationCode,
                        HZ_Unit = unit.HZ_Unit,
                        HZ_Site = unit.HZ_Site,
                        HZ_Zone = unit.HZ_Zone,
                        HZ_ZoneDescription = Zone?.HZ_Description,
                        HZ_Location = unit.HZ_Location,
                        HZ_UnitType = unit.HZ_UnitType,
                        HZ_UnitDescription = unitType == null ? string.Empty : unitType.HZ_Description,
                        HZ_Waste = unit.HZ_LastWaste,
                        HZ_Description = waste == null ? string.Empty : waste.HZ_Description,
                        HZ_HazardClass = waste == null ? string.Empty : waste.HZ_HazardClass,
                        HZ_IsHazardous = waste == null ? null : waste.HZ_IsHazardous,
                        HZ_TopHazard = unit.HZ_TopHazard,
                        HZ_DateTimeCompliance = unit.HZ_DateTimeCompliance,
                        HZ_DateTimeLastSeen = unit.HZ_DateTimeLastSeen,
                        HZ_QtyFigure = qty,
                        HZ_UOM = uom,
                        HZ_Qty = qty + " " + uom,
                        IsVisible = true
                    }).ToList();
        }
    }
}
