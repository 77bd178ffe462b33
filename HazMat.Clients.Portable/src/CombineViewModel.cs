using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using System.Windows.Input;
using MvvmHelpers;
using Xamarin.Forms;
using HazMat.DataObjects;
using HazMat.DataObjects.HelperObjects;
using static HazMat.DataObjects.HelperObjects.Enums;
using HazMat.Utils.Helpers;
using HazMatDLL;

namespace HazMat.Clients.Portable
{
    /// <summary>
    /// Screen model for combining source units into one target unit (HZ1008). All tabs share one
    /// instance; the bound properties read and write the one CombineObject that Combine_Units
    /// receives.
    /// </summary>
    public class CombineViewModel : ViewModelBase
    {
        public CombineObject combineObject;

        string _UnitIDToMove = "";
        string _MoveToText = "";
        string _Filter = "";
        int _FilterBy = 1;
        bool _NoInventoryFound;
        int _Unit_Counter;
        int _Unit_Counter_ToCombine;
        DateTime? _DateTimeShipped;

        /// <summary>
        /// The source units found for the current method (by unit, zone or batch), the same units
        /// grouped by waste for the list, and a second grouping that holds the units of collapsed
        /// groups. Both groupings hold the same unit objects, so IsMoving is shared.
        /// </summary>
        public ObservableRangeCollection<Storage_Xref_Waste> StorageUnits_XRef_Waste { get; } = new ObservableRangeCollection<Storage_Xref_Waste>();
        public ObservableRangeCollection<GroupedStorageUnitCollection<string, Storage_Xref_Waste>> StorageUnits_XRef_Waste_Grouped { get; } = new ObservableRangeCollection<GroupedStorageUnitCollection<string, Storage_Xref_Waste>>();
        public ObservableRangeCollection<GroupedStorageUnitCollection<string, Storage_Xref_Waste>> StorageUnits_XRef_Waste_GroupedCopy { get; } = new ObservableRangeCollection<GroupedStorageUnitCollection<string, Storage_Xref_Waste>>();

        /// <summary>
        /// The waste in the target unit, one row per waste with its summed quantity.
        /// </summary>
        public ObservableRangeCollection<Storage_Xref_Waste> TargetTrackedObjectsGrouped { get; } = new ObservableRangeCollection<Storage_Xref_Waste>();

        public ObservableRangeCollection<HZP_Printers> Printers { get; } = new ObservableRangeCollection<HZP_Printers>();
        public ObservableRangeCollection<HZP_Zone> Zones { get; } = new ObservableRangeCollection<HZP_Zone>();
        public ObservableRangeCollection<HZP_Batch_Info> Batches { get; } = new ObservableRangeCollection<HZP_Batch_Info>();

        public CombineViewModel(INavigation navigation, List<HZP_MobileMenusAppletDetails> appParams) : base(navigation)
        {
            // combineObject must exist before SetParams, because every parameter is written into it.
            combineObject = new CombineObject();
            SetParams(appParams);
        }

        #region Combine, print and sync

        /// <summary>
        /// Runs Combine_Units on the selected sources and the target. The success message (Type 0)
        /// gets the target unit in UnitIDs, because the labels are printed for the target. An
        /// exception comes back as a single client message.
        /// </summary>
        public async Task<List<Msg_Action>> CombineUnits()
        {
            try
            {
                Combine_Units dll = new Combine_Units();
                List<Msg_Action> results = await dll.CombineUnits(combineObject, Globals.user);

                foreach (Msg_Action result in results.Where(r => r.Type == 0))
                {
                    result.UnitIDs = combineObject.ToStorageUnit.HZ_Unit;
                }
                return results;
            }
            catch (Exception ex)
            {
                List<Msg_Action> errorMsgs = new List<Msg_Action>();
                errorMsgs.Add(new Msg_Action() { Style = (int)AlertStyle.Error, Type = (int)MessageType.Client, Message = "Exception within [CombineViewModel.CombineUnits()]. Ex = " + ex.Message });
                return errorMsgs;
            }
        }

        /// <summary>
        /// Prints the unit labels for the given unit on the chosen printer. A missing printer, label
        /// type or label format is passed as an empty string rather than null.
        /// </summary>
        public async Task<Msg_Action> PrintLabels(string UnitId, string TrackingID)
        {
            PrintLablesForWaste dll = new PrintLablesForWaste();

            string printer = "";
            string labelType = "";
            string labelFormat = "";

            if (combineObject.StorageUnitPrinter != null)
                printer = combineObject.StorageUnitPrinter.HZ_Printer;
            if (combineObject.gsLabelType != null)
                labelType = combineObject.gsLabelType;
            if (combineObject.gsLabelFormat != null)
                labelFormat = combineObject.gsLabelFormat;

            return await dll.PrintLabels(UnitId, Globals.user.HZ_Site, printer, labelType, labelFormat, combineObject.StorageUnitQty, "", 0, TrackingID);
        }

        /// <summary>
        /// async void, so callers cannot await it. The stores that the combine wrote sync one after
        /// another when auto-sync is on and the connection allows it.
        /// </summary>
        public async void SyncCreated()
        {
            IConnection connection = DependencyService.Get<IConnection>(DependencyFetchTarget.GlobalInstance);
            if (Globals.AutoSyncAfterTrans_YN == "Y")
            {
                if ((Globals.AllowSyncOnCellular_YN == "Y" && connection.ActiveConnectionType() == ConnectionTypes.Cellular) || (connection.ActiveConnectionType() != ConnectionTypes.Cellular))
                {
                    await StoreManager.StorageUnitStore.SyncAsync();
                    await StoreManager.TrackingidStore.SyncAsync();
                    await StoreManager.SystemHistoryStore.SyncAsync();
                    await StoreManager.ContainersCombinedStore.SyncAsync();
                }
            }
        }

        /// <summary>
        /// Empties the source and target lists after a combine.
        /// </summary>
        public void ClearLists()
        {
            StorageUnits_XRef_Waste.Clear();
            StorageUnits_XRef_Waste_Grouped.Clear();
            StorageUnits_XRef_Waste_GroupedCopy.Clear();
            TargetTrackedObjectsGrouped.Clear();
            SourceUnitsToCombine = null;
        }

        #endregion

        #region Bound properties

        public List<Storage_Xref_Waste> SourceUnitsToCombine
        {
            get { return combineObject.SourceUnitsToCombine; }
            set { combineObject.SourceUnitsToCombine = value; }
        }

        public Storage_Xref_Waste FromStorageUnitObject
        {
            get { return combineObject.FromStorageUnit; }
            set
            {
                if (combineObject.FromStorageUnit != value)
                {
                    combineObject.FromStorageUnit = value;
                    OnPropertyChanged();
                }
            }
        }

        public HZP_Storage_Units ToStorageUnitObject
        {
            get { return combineObject.ToStorageUnit; }
            set
            {
                if (combineObject.ToStorageUnit != value)
                {
                    combineObject.ToStorageUnit = value;
                    OnPropertyChanged();
                }
            }
        }

        public HZP_Printers StorageUnitPrinter
        {
            get { return combineObject.StorageUnitPrinter; }
            set
            {
                if (combineObject.StorageUnitPrinter != value)
                {
                    combineObject.StorageUnitPrinter = value;
                    OnPropertyChanged();
                }
            }
        }

        public int StorageUnitQty
        {
            get { return combineObject.StorageUnitQty; }
            set
            {
                if (combineObject.StorageUnitQty != value)
                {
                    combineObject.StorageUnitQty = value;
                    OnPropertyChanged();
                }
            }
        }

        public string UnitIDToMove
        {
            get { return _UnitIDToMove; }
            set { SetProperty(ref _UnitIDToMove, value); }
        }

        public string MoveToText
        {
            get { return _MoveToText; }
            set { SetProperty(ref _MoveToText, value); }
        }

        /// <summary>
        /// The unit ID, zone or batch number the sources are looked up by; FilterBy says which: 0
        /// batch, 1 unit, 2 zone, the button order of the basic page.
        /// </summary>
        public string Filter
        {
            get { return _Filter; }
            set { SetProperty(ref _Filter, value); }
        }

        public int FilterBy
        {
            get { return _FilterBy; }
            set { SetProperty(ref _FilterBy, value); }
        }

        public string TargetFilter { get; set; }

        public bool NoInventoryFound
        {
            get { return _NoInventoryFound; }
            set { SetProperty(ref _NoInventoryFound, value); }
        }

        public int Unit_Counter
        {
            get { return _Unit_Counter; }
            set { SetProperty(ref _Unit_Counter, value); }
        }

        public int Unit_Counter_ToCombine
        {
            get { return _Unit_Counter_ToCombine; }
            set { SetProperty(ref _Unit_Counter_ToCombine, value); }
        }

        /// <summary>
        /// The shipped date of the unit looked up last, source or target; null when that unit has
        /// not been shipped or was not found.
        /// </summary>
        public DateTime? DateTimeShipped
        {
            get { return _DateTimeShipped; }
            set { SetProperty(ref _DateTimeShipped, value); }
        }

        #endregion

        #region Parameters and lookups

        /// <summary>
        /// Parameter names are trimmed and matched case-sensitively; flags are true only for the
        /// exact trimmed value "YES". Unknown names are ignored.
        /// </summary>
        void SetParams(List<HZP_MobileMenusAppletDetails> appParams)
        {
            foreach (HZP_MobileMenusAppletDetails p in appParams)
            {
                switch (p.HZ_ParamName.Trim())
                {
                    case "FROMSTORAGEUNIT":
                        combineObject.gsFromStorageUnit = p.HZ_ParamValue.Trim();
                        break;
                    case "TOSTORAGEUNIT":
                        combineObject.gsToStorageUnit = p.HZ_ParamValue.Trim();
                        break;
                    case "PRINTER":
                        combineObject.gsPrinter = p.HZ_ParamValue.Trim();
                        break;
                    case "NUMOFLABELS":
                        int numOfLabels = 0;
                        int.TryParse(p.HZ_ParamValue.Trim(), out numOfLabels);
                        combineObject.giNumLabel = numOfLabels;
                        break;
                    case "LABELFORMAT":
                        combineObject.gsLabelFormat = p.HZ_ParamValue.Trim();
                        break;
                    case "LABELTYPE":
                        combineObject.gsLabelType = p.HZ_ParamValue.Trim();
                        break;
                    case "DISPOSALROUTECHECK":
                        combineObject.gbDispostalRouteCheck = p.HZ_ParamValue.Trim() == "YES";
                        break;
                    case "WasteCompatibility":
                        combineObject.gbWasteCompatibility = p.HZ_ParamValue.Trim() == "YES";
                        break;
                    case "WEIGHTLIMITCHECK":
                        combineObject.gbWeightLimitCheck = p.HZ_ParamValue.Trim() == "YES";
                        break;
                    case "AllPrintersForSite":
                        combineObject.gbAllPrintersForSite = p.HZ_ParamValue.Trim() == "YES";
                        break;
                    case "AllowMixHazAndNonHaz":
                        combineObject.gbAllowMixHazAndNonHaz = p.HZ_ParamValue.Trim() == "YES";
                        break;
                    case "ZoneToMoveEmptySourceUnitsToAfterCombine":
                        combineObject.PARAM_ZoneToMoveEmptySourceUnitsToAfterCombine = p.HZ_ParamValue.Trim();
                        break;
                    default:
                        break;
                }
            }
        }

        public async void PopulateZones(bool reload = false)
        {
            if (Zones.Count <= 0 || reload)
                Zones.ReplaceRange(await StoreManager.ZoneStore.GetItemsForSiteAsync(Globals.user.HZ_Site));
        }

        public async void PopulateBatches(bool reload = false)
        {
            if (Batches.Count <= 0 || reload)
                Batches.ReplaceRange(await StoreManager.Batch_InfoStore.GetBatchesForSite(Globals.user.HZ_Site, false, false));
        }

        public async Task<bool> setPrinterByString(string printer)
        {
            if (Printers.Count <= 0)
                Printers.ReplaceRange(await getPrinters());

            StorageUnitPrinter = Printers.Where(p => p.HZ_Printer.ToUpper().Trim() == printer.ToUpper().Trim()).FirstOrDefault();
            if (StorageUnitPrinter == null)
                return false;

            return true;
        }

        /// <summary>
        /// Looks the target unit up as if it had been scanned: the entry shows the ID and the
        /// target's waste is loaded. Returns false when no unit matches.
        /// </summary>
        public async Task<bool> setToStorageUnitByString(string storageUnit)
        {
            // MoveToText first, since the entry's text change clears TargetFilter.
            MoveToText = storageUnit.Trim().ToUpper();
            TargetFilter = MoveToText;
            await ExecuteLoadTargetTrackingidsAsync(false);

            if (ToStorageUnitObject == null)
                return false;

            return true;
        }

        /// <summary>
        /// Sets the zone that the emptied sources are moved to after the combine. Returns false and
        /// leaves no zone when the code matches none of the site's zones.
        /// </summary>
        public async Task<bool> set_MoveToZone_ByString(string zone)
        {
            if (Zones.Count <= 0)
                Zones.ReplaceRange(await StoreManager.ZoneStore.GetItemsForSiteAsync(Globals.user.HZ_Site));

            combineObject.ZoneToMoveEmptySourceUnitsToAfterCombine = Zones.Where(z => z.HZ_Zone.ToUpper().Trim() == zone.ToUpper().Trim()).FirstOrDefault();
            if (combineObject.ZoneToMoveEmptySourceUnitsToAfterCombine == null)
                return false;

            return true;
        }

        /// <summary>
        /// False when quantified waste would go into a target that holds unquantified waste. The
        /// sources checked are the unit being added and the units already picked; with no target
        /// yet there is nothing to check.
        /// </summary>
        public bool CheckWasteType()
        {
            if (ToStorageUnitObject == null)
                return true;

            if (QuantifiedStatus(ToStorageUnitObject.HZ_Unit) != eUnitWasteQuantifiedStatus.UnQuantified)
                return true;

            List<string> sources = StorageUnits_XRef_Waste.Where(u => u.IsMoving).Select(u => u.HZ_Unit).ToList();
            if (FromStorageUnitObject != null)
                sources.Add(FromStorageUnitObject.HZ_Unit);

            foreach (string source in sources.Distinct())
            {
                if (QuantifiedStatus(source) == eUnitWasteQuantifiedStatus.Quantified)
                    return false;
            }
            return true;
        }

        eUnitWasteQuantifiedStatus QuantifiedStatus(string unit)
        {
            eUnitWasteQuantifiedStatus status = eUnitWasteQuantifiedStatus.Error;
            cUnit.Unit_WhatIsQuantifiedStatusOfWasteInUnit(unit, ref status);
            return status;
        }

        async Task<IEnumerable<HZP_Printers>> getPrinters()
        {
            // Every printer of the site with AllPrintersForSite, otherwise the user's zone only.
            if (combineObject.gbAllPrintersForSite)
                return await StoreManager.PrinterStore.GetItemsAsync(false);

            return await StoreManager.PrinterStore.GetItemsByZoneAsync(false, Globals.user.HZ_Zone);
        }

        #endregion

        #region Commands

        /// <summary>
        /// Looks the sources up by Filter. By unit (FilterBy 1) the unit found is added to the
        /// units already listed and picked, unless it has been shipped or its waste type does not
        /// fit the target; by zone or batch the list is replaced by the units found, none picked.
        /// </summary>
        public async Task ExecuteFilterStorageUnits_XRef_Waste_Async(bool force = false)
        {
            try
            {
                IsBusy = true;
                DateTimeShipped = null;

                if (FilterBy == 1)
                {
                    FromStorageUnitObject = null;
                    if (string.IsNullOrWhiteSpace(Filter))
                        return;

                    List<HZP_Storage_Units> units = (await StoreManager.StorageUnitStore.GetStorageUnitsByUnit(force, Filter)).ToList();
                    Storage_Xref_Waste found = (await getStorageUnits_XRef_Waste(force, units)).FirstOrDefault();
                    NoInventoryFound = found == null;
                    if (found == null)
                        return;

                    FromStorageUnitObject = found;
                    DateTimeShipped = found.HZ_DateTimeShipped;
                    if (DateTimeShipped != null || !CheckWasteType())
                        return;

                    Storage_Xref_Waste listed = StorageUnits_XRef_Waste.SearchByUnit(found.HZ_Unit.ToUpper().Trim()).FirstOrDefault();
                    if (listed != null)
                        listed.IsMoving = true;
                    else
                    {
                        found.IsMoving = true;
                        StorageUnits_XRef_Waste.Add(found);
                    }
                }
                else
                {
                    List<HZP_Storage_Units> units = new List<HZP_Storage_Units>();
                    if (!string.IsNullOrWhiteSpace(Filter))
                    {
                        if (FilterBy == 2)
                            units = (await StoreManager.StorageUnitStore.GetStorageUnitsByZone(force, Filter)).ToList();
                        else
                            units = (await StoreManager.StorageUnitStore.GetStorageUnitsByBatch(force, Filter)).ToList();
                    }

                    StorageUnits_XRef_Waste.ReplaceRange(await getStorageUnits_XRef_Waste(force, units));
                    NoInventoryFound = StorageUnits_XRef_Waste.Count == 0;
                }

                SortUnits();
            }
            finally
            {
                IsBusy = false;
            }
        }

        void SortUnits()
        {
            StorageUnits_XRef_Waste_Grouped.ReplaceRange(StorageUnits_XRef_Waste.FilterAndGroupByWaste());
            StorageUnits_XRef_Waste_GroupedCopy.ReplaceRange(StorageUnits_XRef_Waste.FilterAndGroupByWaste());
            Unit_Counter = StorageUnits_XRef_Waste.Count;
            Unit_Counter_ToCombine = StorageUnits_XRef_Waste.Where(u => u.IsMoving).Count();
        }

        ICommand loadTargetTrackingidsCommand;
        public ICommand LoadTargetTrackingidsCommand
        {
            get { return loadTargetTrackingidsCommand ?? (loadTargetTrackingidsCommand = new Command<bool>(async (force) => await ExecuteLoadTargetTrackingidsAsync(force))); }
        }

        /// <summary>
        /// Looks the target up by TargetFilter and loads its waste; the target is null when no unit
        /// matches.
        /// </summary>
        public async Task ExecuteLoadTargetTrackingidsAsync(bool force = false)
        {
            DateTimeShipped = null;
            ToStorageUnitObject = null;
            if (string.IsNullOrWhiteSpace(TargetFilter))
            {
                TargetTrackedObjectsGrouped.Clear();
                return;
            }

            HZP_Storage_Units unit = (await StoreManager.StorageUnitStore.GetStorageUnitsByUnit(force, TargetFilter)).FirstOrDefault();
            ToStorageUnitObject = unit;
            DateTimeShipped = unit == null ? null : unit.HZ_DateTimeShipped;
            TargetTrackedObjectsGrouped.ReplaceRange(await getTrackedItemsSummedByWaste(force, unit));
        }

        ICommand loadAllCommand;
        public ICommand LoadAllCommand
        {
            get { return loadAllCommand ?? (loadAllCommand = new Command<bool>(async (force) => await ExecuteLoadAllCommandAsync(force))); }
        }

        public async Task<bool> ExecuteLoadAllCommandAsync(bool force = false)
        {
            // Returns false only when a load or combine is already running.
            if (IsBusy)
                return false;

            try
            {
                IsBusy = true;
                if (Printers.Count <= 0 || force)
                    Printers.ReplaceRange(await getPrinters());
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

        #endregion

        #region Private helpers

        /// <summary>
        /// The units as list rows with their last waste's description and hazard class, their type
        /// and zone descriptions and their quantity per unit of measure.
        /// </summary>
        async Task<IEnumerable<Storage_Xref_Waste>> getStorageUnits_XRef_Waste(bool force, List<HZP_Storage_Units> units)
        {
            if (units.Count == 0)
                return new List<Storage_Xref_Waste>();

            List<HZP_Waste_Master> wasteMasters = (await StoreManager.WasteMasterStore.GetWasteProfilesForContainersLastWasteIDs(units)).ToList();
            List<HZP_Storage_Unit_Types> unitTypes = (await StoreManager.StorageUnitTypeStore.GetItemsAsync(false)).ToList();
            List<HZP_Zone> zones = (await StoreManager.ZoneStore.GetItemsAsync(false)).ToList();
            var quantities = (await StoreManager.TrackingidStore.GetTrackingidsForStorageUnits(units, force))
                .GroupBy(t => new { t.HZ_Unit, UOM = t.HZ_UOM == null ? string.Empty : t.HZ_UOM.ToLower() })
                .Select(g => new { g.Key.HZ_Unit, g.Key.UOM, Qty = g.Sum(t => t.HZ_Qty) })
                .ToList();

            return (from unit in units
                    join w in wasteMasters on unit.HZ_LastWaste equals w.HZ_Waste into gw
                    from waste in gw.DefaultIfEmpty()
                    join t in unitTypes on unit.HZ_UnitType equals t.HZ_UnitType into gt
                    from type in gt.DefaultIfEmpty()
                    join z in zones on unit.HZ_Zone equals z.HZ_Zone into gz
                    from zone in gz.DefaultIfEmpty()
                    join q in quantities on unit.HZ_Unit equals q.HZ_Unit into gq
                    from qty in gq.DefaultIfEmpty()
                    select new Storage_Xref_Waste()
                    {
                        HZ_InstallationCode = unit.HZ_InstallationCode,
                        HZ_Waste = unit.HZ_LastWaste,
                        HZ_Description = waste == null ? string.Empty : waste.HZ_Description,
                        HZ_HazardClass = waste == null ? string.Empty : waste.HZ_HazardClass,
                        HZ_Location = unit.HZ_Location,
                        HZ_Site = unit.HZ_Site,
                        HZ_Zone = unit.HZ_Zone,
                        HZ_ZoneDescription = zone == null ? string.Empty : zone.HZ_Description,
                        HZ_TopHazard = unit.HZ_TopHazard,
                        HZ_Unit = unit.HZ_Unit,
                        HZ_UnitType = unit.HZ_UnitType,
                        HZ_UnitDescription = type == null ? string.Empty : type.HZ_Description,
                        HZ_DateTimeCompliance = unit.HZ_DateTimeCompliance,
                        HZ_DateTimeShipped = unit.HZ_DateTimeShipped,
                        HZ_Qty = qty == null ? "0" : qty.Qty + " " + qty.UOM,
                        HZ_LotNumber = unit.HZ_LotNumber,
                        IsVisible = true
                    }).GroupBy(r => r.HZ_Unit).Select(g => g.First()).ToList();
        }

        /// <summary>
        /// The tracked items in the unit summed per waste, one row each.
        /// </summary>
        async Task<IEnumerable<Storage_Xref_Waste>> getTrackedItemsSummedByWaste(bool force, HZP_Storage_Units unit)
        {
            if (unit == null)
                return new List<Storage_Xref_Waste>();

            List<HZP_TrackingID> trackingids = (await StoreManager.TrackingidStore.GetTrackingidsForStorageUnit(unit.HZ_Unit, force)).ToList();
            List<HZP_Waste_Master> wastes = new List<HZP_Waste_Master>();
            foreach (string wasteCode in trackingids.Select(t => t.HZ_Waste).Where(w => !string.IsNullOrEmpty(w)).Distinct())
            {
                HZP_Waste_Master profile = await StoreManager.WasteMasterStore.GetItemByWasteCode(wasteCode);
                if (profile != null)
                    wastes.Add(profile);
            }

            List<Storage_Xref_Waste> items = (from t in trackingids
                                              join w in wastes on t.HZ_Waste equals w.HZ_Waste into gw
                                              from waste in gw.DefaultIfEmpty()
                                              select new Storage_Xref_Waste()
                                              {
                                                  HZ_InstallationCode = t.HZ_InstallationCode,
                                                  HZ_Trackingid = t.HZ_Trackingid,
                                                  HZ_Waste = t.HZ_Waste,
                                                  HZ_Description = waste == null ? string.Empty : waste.HZ_Description,
                                                  HZ_HazardClass = waste == null ? string.Empty : waste.HZ_HazardClass,
                                                  HZ_Unit = unit.HZ_Unit,
                                                  HZ_UnitType = unit.HZ_UnitType,
                                                  HZ_Site = unit.HZ_Site,
                                                  HZ_Zone = unit.HZ_Zone,
                                                  HZ_Location = unit.HZ_Location,
                                                  HZ_QtyFigure = t.HZ_Qty ?? 0,
                                                  HZ_UOM = t.HZ_UOM ?? string.Empty,
                                                  IsVisible = true
                                              }).ToList();

            return items.FilterAndSumByWaste();
        }

        #endregion
    }
}
