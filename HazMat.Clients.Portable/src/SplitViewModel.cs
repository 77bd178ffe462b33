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
    /// Screen model for splitting part of a unit's waste into another unit, or into a new unit when
    /// the target is auto-generated (HZ1014). All tabs share one instance; the bound properties read
    /// and write the one SplitObject that Split_Unit receives.
    /// </summary>
    public class SplitViewModel : ViewModelBase
    {
        public SplitObject splitWaste;

        HZP_Scales _SelectedScale;

        public ObservableRangeCollection<HZP_Storage_Units> StorageUnits { get; } = new ObservableRangeCollection<HZP_Storage_Units>();
        public ObservableRangeCollection<HZP_Storage_Unit_Types> StorageUnitTypes { get; } = new ObservableRangeCollection<HZP_Storage_Unit_Types>();
        public ObservableRangeCollection<HZT_UOM_Types> UOMs { get; } = new ObservableRangeCollection<HZT_UOM_Types>();
        public ObservableRangeCollection<HZP_Scales> Scales { get; } = new ObservableRangeCollection<HZP_Scales>();
        public ObservableRangeCollection<HZP_Printers> Printers { get; } = new ObservableRangeCollection<HZP_Printers>();

        /// <summary>
        /// The waste in the source and in the target unit, one row per waste with its summed
        /// quantity.
        /// </summary>
        public ObservableRangeCollection<Storage_Xref_Waste> SourceTrackedObjectsGrouped { get; } = new ObservableRangeCollection<Storage_Xref_Waste>();
        public ObservableRangeCollection<Storage_Xref_Waste> TargetTrackedObjectsGrouped { get; } = new ObservableRangeCollection<Storage_Xref_Waste>();

        public SplitViewModel(INavigation navigation, List<HZP_MobileMenusAppletDetails> appParams) : base(navigation)
        {
            // splitWaste must exist before SetParams, because every parameter is written into it.
            splitWaste = new SplitObject();
            SetParams(appParams);
        }

        #region Split, print and sync

        /// <summary>
        /// Runs Split_Unit. The success message (Type 0) gets the target unit in UnitIDs, which is
        /// the new unit's ID when the target was auto-generated, because the labels are printed for
        /// the target. An exception comes back as a single client message.
        /// </summary>
        public async Task<List<Msg_Action>> SplitWaste()
        {
            List<Msg_Action> msgs = new List<Msg_Action>();
            if (FromStorageUnitObject == null)
            {
                msgs.Add(new Msg_Action() { Style = (int)AlertStyle.Error, Type = (int)MessageType.Client, Message = Localize.GetString("Storage_Unit_does_not_exist") });
                return msgs;
            }

            try
            {
                Split_Unit dll = new Split_Unit();
                msgs = await dll.SplitUnit(splitWaste, Globals.user);

                foreach (Msg_Action m in msgs.Where(m => m.Type == 0))
                {
                    m.UnitIDs = splitWaste.ToUnit;
                }
                return msgs;
            }
            catch (Exception ex)
            {
                msgs = new List<Msg_Action>();
                msgs.Add(new Msg_Action() { Style = (int)AlertStyle.Error, Type = (int)MessageType.Client, Message = "Exception within [SplitViewModel.SplitWaste()]. Ex = " + ex.Message });
                return msgs;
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

            if (splitWaste.StorageUnitPrinter != null)
                printer = splitWaste.StorageUnitPrinter.HZ_Printer;
            if (splitWaste.gsInternalOrExternalLabel != null)
                labelType = splitWaste.gsInternalOrExternalLabel;
            if (splitWaste.gsLabelFormat != null)
                labelFormat = splitWaste.gsLabelFormat;

            return await dll.PrintLabels(UnitId, Globals.user.HZ_Site, printer, labelType, labelFormat, splitWaste.NumOfLabeles, "", 0, TrackingID);
        }

        /// <summary>
        /// async void, so callers cannot await it. The stores that the split wrote sync one after
        /// another when auto-sync is on and the connection allows it.
        /// </summary>
        public async void SyncCreated()
        {
            IConnection connection = DependencyService.Get<IConnection>(DependencyFetchTarget.GlobalInstance);
            if (Globals.AutoSyncAfterTrans_YN == "Y")
            {
                if ((Globals.AllowSyncOnCellular_YN == "Y" && connection.ActiveConnectionType() == ConnectionTypes.Cellular) || (connection.ActiveConnectionType() != ConnectionTypes.Cellular))
                {
                    await StoreManager.Client_NextIDsStore.SyncAsync();
                    await StoreManager.StorageUnitStore.SyncAsync();
                    await StoreManager.TrackingidStore.SyncAsync();
                    await StoreManager.SystemHistoryStore.SyncAsync();
                }
            }
        }

        #endregion

        #region Bound properties

        public string FromStorageUnit
        {
            get { return splitWaste.FromUnit; }
            set
            {
                if (splitWaste.FromUnit != value)
                {
                    splitWaste.FromUnit = value;
                    OnPropertyChanged();
                }
            }
        }

        public HZP_Storage_Units FromStorageUnitObject
        {
            get { return splitWaste.FromStorageUnitObject; }
            set
            {
                if (splitWaste.FromStorageUnitObject != value)
                {
                    splitWaste.FromStorageUnitObject = value;
                    OnPropertyChanged();
                }
            }
        }

        public string ToStorageUnit
        {
            get { return splitWaste.ToUnit; }
            set
            {
                if (splitWaste.ToUnit != value)
                {
                    splitWaste.ToUnit = value;
                    OnPropertyChanged();
                }
            }
        }

        public HZP_Storage_Units ToStorageUnitObject
        {
            get { return splitWaste.ToStorageUnitObject; }
            set
            {
                if (splitWaste.ToStorageUnitObject != value)
                {
                    splitWaste.ToStorageUnitObject = value;
                    OnPropertyChanged();
                }
            }
        }

        /// <summary>
        /// The type of the unit that is created when the target is auto-generated.
        /// </summary>
        public HZP_Storage_Unit_Types StorageUnitType
        {
            get { return splitWaste.ToStorageUnitType; }
            set
            {
                if (splitWaste.ToStorageUnitType != value)
                {
                    splitWaste.ToStorageUnitType = value;
                    OnPropertyChanged();
                }
            }
        }

        public double WasteQty
        {
            get { return splitWaste.SplitQty; }
            set
            {
                if (splitWaste.SplitQty != value)
                {
                    splitWaste.SplitQty = value;
                    OnPropertyChanged();
                }
            }
        }

        public HZT_UOM_Types UOM
        {
            get { return splitWaste.UOM; }
            set
            {
                if (splitWaste.UOM != value)
                {
                    splitWaste.UOM = value;
                    OnPropertyChanged();
                }
            }
        }

        /// <summary>
        /// The UOM in use before percentage mode, put back when the user returns to weight/volume.
        /// </summary>
        public HZT_UOM_Types perviousUOM { get; set; }

        /// <summary>
        /// 0 weight/volume, 1 percentage estimate; it is the split type Split_Unit reads, where 1
        /// means the quantity is a percentage.
        /// </summary>
        public int WeightTypeIndex
        {
            get { return splitWaste.SplitType; }
            set
            {
                if (splitWaste.SplitType != value)
                {
                    splitWaste.SplitType = value;
                    OnPropertyChanged();
                }
            }
        }

        public bool IncTare
        {
            get { return splitWaste.IncTare; }
            set
            {
                if (splitWaste.IncTare != value)
                {
                    splitWaste.IncTare = value;
                    OnPropertyChanged();
                }
            }
        }

        public HZP_Scales SelectedScale
        {
            get { return _SelectedScale; }
            set { SetProperty(ref _SelectedScale, value); }
        }

        public HZP_Printers StorageUnitPrinter
        {
            get { return splitWaste.StorageUnitPrinter; }
            set
            {
                if (splitWaste.StorageUnitPrinter != value)
                {
                    splitWaste.StorageUnitPrinter = value;
                    OnPropertyChanged();
                }
            }
        }

        public int NumberOfUnitLabels
        {
            get { return splitWaste.NumOfLabeles; }
            set
            {
                if (splitWaste.NumOfLabeles != value)
                {
                    splitWaste.NumOfLabeles = value;
                    OnPropertyChanged();
                }
            }
        }

        public string SourceFilter { get; set; }
        public string TargetFilter { get; set; }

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
                    case "AUTOGENSTORAGEUNIT":
                        splitWaste.gbAutoGenStorageUnit = p.HZ_ParamValue.Trim() == "YES";
                        break;
                    case "FROMSTORAGEUNIT":
                        splitWaste.gsFromStorageUnit = p.HZ_ParamValue.Trim();
                        break;
                    case "TOSTORAGEUNIT":
                        splitWaste.gsToStorageUnit = p.HZ_ParamValue.Trim();
                        break;
                    case "TOSTORAGEUNITTYPE":
                        splitWaste.gsToStorageUnitType = p.HZ_ParamValue.Trim();
                        break;
                    case "TOSTORAGELOCATION":
                        splitWaste.gsToStorageLocation = p.HZ_ParamValue.Trim();
                        break;
                    case "TOWASTEZONE":
                        splitWaste.gsToWasteZone = p.HZ_ParamValue.Trim();
                        break;
                    case "LABELFORMAT":
                        splitWaste.gsLabelFormat = p.HZ_ParamValue.Trim();
                        break;
                    case "LABELTYPE":
                        splitWaste.gsInternalOrExternalLabel = p.HZ_ParamValue.Trim();
                        break;
                    case "NUMOFLABELS":
                        int numOfLabels = 0;
                        int.TryParse(p.HZ_ParamValue.Trim(), out numOfLabels);
                        splitWaste.giNumOfLabels = numOfLabels;
                        break;
                    case "PRINTER":
                        splitWaste.gsPrinter = p.HZ_ParamValue.Trim();
                        break;
                    case "AllPrintersForSite":
                        splitWaste.gbAllPrintersForSite = p.HZ_ParamValue.Trim() == "YES";
                        break;
                    case "SPLITQTY":
                        double splitQty = 0;
                        double.TryParse(p.HZ_ParamValue.Trim(), out splitQty);
                        splitWaste.gdSplitQty = splitQty;
                        break;
                    case "SPLITUOM":
                        splitWaste.gsSplitUOM = p.HZ_ParamValue.Trim();
                        break;
                    case "ALLOWPERCENTESTIMATE":
                        splitWaste.gbAllowPercentEstimate = p.HZ_ParamValue.Trim() == "YES";
                        break;
                    case "DEFPROMPTEXACTQTY":
                        splitWaste.gbDefaultPromptExactQty = p.HZ_ParamValue.Trim() == "YES";
                        break;
                    case "DISPOSALROUTECHECK":
                        splitWaste.gbDisposalRouteCheck = p.HZ_ParamValue.Trim() == "YES";
                        break;
                    case "TAGGINGITEMSINUNIT":
                        splitWaste.gbIsTaggingItemsInUnit = p.HZ_ParamValue.Trim() == "YES";
                        break;
                    default:
                        break;
                }
            }
        }

        /// <summary>
        /// Loads the source as if it had been scanned. Returns false when no unit matches.
        /// </summary>
        public async Task<bool> setFromStorageUnitByString(string storageUnit)
        {
            SourceFilter = storageUnit.Trim().ToUpper();
            await ExecuteLoadSourceTrackingidsAsync(false);

            if (FromStorageUnitObject == null)
                return false;

            return true;
        }

        /// <summary>
        /// Loads the target as if it had been scanned. Returns false when no unit matches.
        /// </summary>
        public async Task<bool> setToStorageUnitByString(string storageUnit)
        {
            TargetFilter = storageUnit.Trim().ToUpper();
            await ExecuteLoadTargetTrackingidsAsync(false);

            if (ToStorageUnitObject == null)
                return false;

            return true;
        }

        /// <summary>
        /// Selects the unit type for an auto-generated target; false when the code is empty or
        /// matches no type.
        /// </summary>
        public async Task<bool> setStorageUnitTypeByString(string storageUnitType)
        {
            if (string.IsNullOrWhiteSpace(storageUnitType))
                return false;

            if (StorageUnitTypes.Count <= 0)
                StorageUnitTypes.ReplaceRange(await StoreManager.StorageUnitTypeStore.GetItemsAsync(false));

            StorageUnitType = StorageUnitTypes.Where(t => t.HZ_UnitType.ToUpper().Trim() == storageUnitType.ToUpper().Trim()).FirstOrDefault();
            if (StorageUnitType == null)
                return false;

            return true;
        }

        public async Task<bool> setUOMByString(string uom)
        {
            if (UOMs.Count <= 0)
                UOMs.ReplaceRange(await StoreManager.UOMTypeStore.GetItemsAsync(false));

            UOM = UOMs.Where(u => u.HZ_UOM.ToUpper().Trim() == uom.ToUpper().Trim()).FirstOrDefault();
            if (UOM == null)
                return false;

            return true;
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
        /// Switches the quantity to a percentage: the UOM becomes the installation's percentage
        /// UOM, the one Split_Unit compares against. When the UOM list has no such entry, one is
        /// made for it.
        /// </summary>
        public void setUOMPercent()
        {
            HZT_UOM_Types percent = UOMs.Where(u => u.HZ_UOM.ToUpper().Trim() == Globals.PercentageUom.ToUpper().Trim()).FirstOrDefault();
            if (percent == null)
                percent = new HZT_UOM_Types() { HZ_UOM = Globals.PercentageUom, HZ_Description = Globals.PercentageUom };

            UOM = percent;
            WeightTypeIndex = 1;
        }

        /// <summary>
        /// When the two codes are equal the value is returned unchanged without calling cUOM.
        /// </summary>
        public decimal ConvertUom(string FromUom, string ToUom, decimal value)
        {
            decimal retVal = value;

            if (FromUom != ToUom)
            {
                cUOM.Convert(value, FromUom, ToUom, ref retVal);
            }

            return retVal;
        }

        /// <summary>
        /// False when quantified waste would be split into a target that holds unquantified waste.
        /// With no source or no existing target there is nothing to check.
        /// </summary>
        public bool CheckWasteType()
        {
            if (FromStorageUnitObject == null || ToStorageUnitObject == null || splitWaste.gbAutoGenStorageUnit)
                return true;

            if (QuantifiedStatus(FromStorageUnitObject.HZ_Unit) == eUnitWasteQuantifiedStatus.Quantified
                && QuantifiedStatus(ToStorageUnitObject.HZ_Unit) == eUnitWasteQuantifiedStatus.UnQuantified)
                return false;

            return true;
        }

        /// <summary>
        /// A percentage of unquantified waste can only be carried between units of different types
        /// when both types have a maximum quantity, the capacity Split_Unit scales the percentage
        /// by. False when one is missing; true when source or target is not known yet, the types
        /// are the same or the source holds quantified waste.
        /// </summary>
        public bool CheckCapacity()
        {
            if (FromStorageUnitObject == null)
                return true;

            string toUnitType = null;
            if (splitWaste.gbAutoGenStorageUnit)
            {
                if (StorageUnitType != null)
                    toUnitType = StorageUnitType.HZ_UnitType;
            }
            else if (ToStorageUnitObject != null)
                toUnitType = ToStorageUnitObject.HZ_UnitType;

            if (toUnitType == null || FromStorageUnitObject.HZ_UnitType.ToUpper().Trim() == toUnitType.ToUpper().Trim())
                return true;

            if (QuantifiedStatus(FromStorageUnitObject.HZ_Unit) == eUnitWasteQuantifiedStatus.Quantified)
                return true;

            return UnitTypeMaxQty(FromStorageUnitObject.HZ_UnitType) > 0 && UnitTypeMaxQty(toUnitType) > 0;
        }

        eUnitWasteQuantifiedStatus QuantifiedStatus(string unit)
        {
            eUnitWasteQuantifiedStatus status = eUnitWasteQuantifiedStatus.Error;
            cUnit.Unit_WhatIsQuantifiedStatusOfWasteInUnit(unit, ref status);
            return status;
        }

        decimal UnitTypeMaxQty(string unitType)
        {
            object maxQty = null;
            cRetval retval = cUnitTypes.GetField(unitType.Trim(), cUnitTypes.eHZT_Storage_Unit_Types.HZ_MaxQty, ref maxQty);
            if (!retval.IsValid() || maxQty == null)
                return 0;

            decimal value = 0;
            decimal.TryParse(maxQty.ToString(), System.Globalization.NumberStyles.Any, System.Globalization.CultureInfo.InvariantCulture, out value);
            return value;
        }

        async Task<IEnumerable<HZP_Printers>> getPrinters()
        {
            // Every printer of the site with AllPrintersForSite, otherwise the user's zone only.
            if (splitWaste.gbAllPrintersForSite)
                return await StoreManager.PrinterStore.GetItemsAsync(false);

            return await StoreManager.PrinterStore.GetItemsByZoneAsync(false, Globals.user.HZ_Zone);
        }

        #endregion

        #region Commands

        /// <summary>
        /// Looks the source up by SourceFilter and loads its waste. The source ID keeps the text
        /// entered even when no unit matches; the unit object is then null.
        /// </summary>
        public async Task ExecuteLoadSourceTrackingidsAsync(bool force = false)
        {
            FromStorageUnit = SourceFilter;
            FromStorageUnitObject = null;
            if (string.IsNullOrWhiteSpace(SourceFilter))
            {
                SourceTrackedObjectsGrouped.Clear();
                return;
            }

            HZP_Storage_Units unit = (await StoreManager.StorageUnitStore.GetStorageUnitsByUnit(force, SourceFilter)).FirstOrDefault();
            if (unit != null)
                FromStorageUnit = unit.HZ_Unit;
            FromStorageUnitObject = unit;
            SourceTrackedObjectsGrouped.ReplaceRange(await getTrackedItemsSummedByWaste(force, unit));
        }

        /// <summary>
        /// Looks the target up by TargetFilter and loads its waste, as for the source.
        /// </summary>
        public async Task ExecuteLoadTargetTrackingidsAsync(bool force = false)
        {
            ToStorageUnit = TargetFilter;
            ToStorageUnitObject = null;
            if (string.IsNullOrWhiteSpace(TargetFilter))
            {
                TargetTrackedObjectsGrouped.Clear();
                return;
            }

            HZP_Storage_Units unit = (await StoreManager.StorageUnitStore.GetStorageUnitsByUnit(force, TargetFilter)).FirstOrDefault();
            if (unit != null)
                ToStorageUnit = unit.HZ_Unit;
            ToStorageUnitObject = unit;
            TargetTrackedObjectsGrouped.ReplaceRange(await getTrackedItemsSummedByWaste(force, unit));
        }

        ICommand loadAllCommand;
        /// <summary>
        /// Takes no parameter: the navigation page executes it with null.
        /// </summary>
        public ICommand LoadAllCommand
        {
            get { return loadAllCommand ?? (loadAllCommand = new Command(async () => await ExecuteLoadAllCommandAsync())); }
        }

        public async Task<bool> ExecuteLoadAllCommandAsync()
        {
            // Returns false only when a load or split is already running.
            if (IsBusy)
                return false;

            try
            {
                IsBusy = true;
                if (StorageUnits.Count <= 0)
                    StorageUnits.ReplaceRange(await StoreManager.StorageUnitStore.GetItemsAsync(false));
                if (StorageUnitTypes.Count <= 0)
                    StorageUnitTypes.ReplaceRange(await StoreManager.StorageUnitTypeStore.GetItemsAsync(false));
                if (UOMs.Count <= 0)
                    UOMs.ReplaceRange(await StoreManager.UOMTypeStore.GetItemsAsync(false));
                if (Scales.Count <= 0)
                    Scales.ReplaceRange(await StoreManager.ScaleStore.GetItemsAsync(false));
                if (Printers.Count <= 0)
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
                                                  HZ_UOM = t.HZ_OriginalUOM ?? string.Empty,
                                                  IsVisible = true
                                              }).ToList();

            return items.FilterAndSumByWaste();
        }

        #endregion
    }
}
