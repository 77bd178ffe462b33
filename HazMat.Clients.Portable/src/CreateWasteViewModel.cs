/*
 * Backs the create-waste screen. Most bound properties read and write straight through to one
 * CreateWasteObject, newWaste, which CreateRecord later posts. The constructor copies applet
 * parameters into newWaste with SetParams. ExecuteLoadAllCommandAsync then fills the lookup lists
 * from StoreManager stores, and the set...ByString methods pick items from those lists. Choosing a
 * unit, unit type, waste code or UOM sets off a chain: tare, capacity and load limit are derived,
 * calculateCurrentWeightInUnit sums what the unit already holds, and
 * calculateQtyToTransactAndProjectedWeightInUnit works out the quantity to create and the
 * projected weights, then raises change events for the text and colour properties.
 */
using HazMat.DataObjects;
using HazMat.DataObjects.HelperObjects;
using static HazMat.DataObjects.HelperObjects.Enums;
using HazMatDLL;
using MvvmHelpers;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using System.Windows.Input;
using HazMat.Utils.Helpers;
using Xamarin.Forms;
using HazMat.Clients.Portable;

namespace HazMat.Clients.Portable
{
    public class CreateWasteViewModel : ViewModelBase
    {
        /// <summary>
        /// Holds the status returned by the last cUnit call made in calculateCurrentWeightInUnit.
        /// Only its Type is read, and it is compared with eRetval.Valid to decide between a number
        /// and an error text.
        /// </summary>
        cRetval retval;

        /// <summary>
        /// Passed to the cross-reference weight lookup whenever the waste code or unit type
        /// changes. No code in this class assigns it, so the lookup receives false.
        /// </summary>
        bool forceRefresh;

        /// <summary>
        /// The record being built and later posted by CreateRecord. Besides the user's entries, it
        /// carries the gb/gs parameter fields that SetParams fills, which steer defaults, locks and
        /// prompts throughout this class.
        /// </summary>
        public CreateWasteObject newWaste;

        #region public properties for the XAML bindings
        /// <summary>
        /// The list the waste-code picker binds to. Unlike the other lists it has a setter, because
        /// ExecuteLoadWasteCodesCommand and getDefaultWasteCodes swap in a new instance and then
        /// raise PropertyChanged("WasteCodes") by hand.
        /// </summary>
        public ObservableRangeCollection<HZP_Waste_Master> WasteCodes { get; set; } = new ObservableRangeCollection<HZP_Waste_Master>();
        /// <summary>
        /// The full waste-profile list from getWasteCodes. The private getDefaultWasteCodes joins
        /// zone cross-references against this list, so it must be filled first; otherwise the
        /// default list comes out empty.
        /// </summary>
        public ObservableRangeCollection<HZP_Waste_Master> AllWasteCodes { get; } = new ObservableRangeCollection<HZP_Waste_Master>();
        public ObservableRangeCollection<HZP_Waste_Master> WasteCodesForZone { get; } = new ObservableRangeCollection<HZP_Waste_Master>();
        /// <summary>
        /// The subset of AllWasteCodes cross-referenced to a zone. WasteCodes is switched to it
        /// when the picker is limited to zone defaults.
        /// </summary>
        public ObservableRangeCollection<HZP_Waste_Master> DefaultWasteCodes { get; } = new ObservableRangeCollection<HZP_Waste_Master>();
        public ObservableRangeCollection<HZP_Zone> Zones { get; } = new ObservableRangeCollection<HZP_Zone>();
        public ObservableRangeCollection<HZP_Storage_Unit_Types> UnitTypes { get; } = new ObservableRangeCollection<HZP_Storage_Unit_Types>();
        public ObservableRangeCollection<HZT_LabSmall_Containers> ContainerTypes { get; } = new ObservableRangeCollection<HZT_LabSmall_Containers>();
        public ObservableRangeCollection<HZT_UOM_Types> UOM_Types { get; } = new ObservableRangeCollection<HZT_UOM_Types>();
        public ObservableRangeCollection<HZP_Scales> Scales { get; } = new ObservableRangeCollection<HZP_Scales>();
        public ObservableRangeCollection<HZP_Printers> Printers { get; } = new ObservableRangeCollection<HZP_Printers>();
        public ObservableRangeCollection<HZP_Projects> Projects { get; } = new ObservableRangeCollection<HZP_Projects>();
        /// <summary>
        /// Tracked items of the chosen storage unit, replaced by setStorageUnitByString. The raw
        /// current weight, ShowOfCap, the UOM forced for a quantified unit and setStorageUnitCurQty
        /// all read this list.
        /// </summary>
        public List<HZP_TrackingID> TrackingIDs { get; set; } = new List<HZP_TrackingID>();
        public List<HZT_UOM> UOMs { get; set; } = new List<HZT_UOM>();
        /// <summary>
        /// Both indexes start at 1, the total choice. On a fresh form, QtyToTransact is therefore
        /// first derived from WasteQtyTotal, not WasteQtyAdditional.
        /// </summary>
        int _TotalWeightOrAdditional_Index = 1;
        int _TotalEstimateOrAdditional_Index = 1;
        bool _WeightFormVisible = true;
        bool _ExactWeightOrEstimate_Visible = true;
        bool _uomGroup_Visible = true;
        bool _TotalEstimateOrAdditional_Visible = true;
        bool _OfCapEnabled = true;
        /// <summary>
        /// Holds an upper-case error text when the weight already in the unit cannot be worked out.
        /// CurrentWeightInUnit_Text and ProjectedNewWeightInUnit_Text show it in place of a number,
        /// and the projection treats any non-blank value as unknown and falls back to zero.
        /// </summary>
        string _ErrorCalculatingCurrentWeightInUnit = "";
        /// <summary>
        /// The percentage quoted by overviewText in its %-of-capacity and unquantified messages.
        /// </summary>
        decimal _wasteQtyPercent;



        #endregion

        #region public constructors
        /// <summary>
        /// newWaste must exist before SetParams runs, because SetParams writes every parameter
        /// straight into it. appParams must not be null, because iterating a null list with foreach
        /// throws.
        /// </summary>
        public CreateWasteViewModel(INavigation navigation, List<HZP_MobileMenusAppletDetails> appParams)
            : base(navigation)
        {
            newWaste = new CreateWasteObject();
            SetParams(appParams);
        }
        #endregion

        #region public properties specific to this ViewModel

        /// <summary>
        /// Posts newWaste for the current user first and returns the post's messages unchanged. The
        /// steps after the post only refresh this view model, so the screen shows the unit as it
        /// stands after the new waste.
        /// </summary>
        public async Task<List<Msg_Action>> CreateRecord()
        {
            var msgActions = await new HazMatDLL.Generate_Create_Waste().PostGenerate_Create_Waste(newWaste, Globals.user);

            if (newWaste.storageUnitObject == null)
            {
                // Resolves the unit object from the typed id when it was not resolved before. The
                // StorageUnitObject setter reached through this call already queries the status
                // and recomputes the weight.
                await setStorageUnitByString(newWaste.storageUnit);
            }

            if (newWaste.storageUnitObject != null)
            {
                // Only an empty-unit status is asked again, since the unit now holds the waste
                // just created. A status that was already Quantified or UnQuantified is kept as it
                // is.
                if (QuantifiedStatusOfWasteInUnit == eUnitWasteQuantifiedStatus.ContainsNoTrackedItem)
                {
                    eUnitWasteQuantifiedStatus val = eUnitWasteQuantifiedStatus.ContainsNoTrackedItem;
                    // cUnit fills val through the ref parameter. val starts as
                    // ContainsNoTrackedItem, so that value stands if the call leaves it
                    // unassigned.
                    cUnit.Unit_WhatIsQuantifiedStatusOfWasteInUnit(newWaste.storageUnitObject.HZ_Unit, ref val);
                    QuantifiedStatusOfWasteInUnit = val;
                }
                // Re-sums the unit's contents, which also recomputes the quantity and projected
                // weights shown.
                calculateCurrentWeightInUnit();
            }


            return msgActions;
        }

        /// <summary>
        /// Builds a ReceiveObject from the current unit id, unit object, unit type and MoveZone,
        /// the zone to receive into, with unit auto-creation switched off. It passes the object to
        /// Receive_Units.Receive_Back for the current user. Any exception becomes a single modal
        /// error Msg_Action carrying the exception message, so the caller gets a list back either
        /// way.
        /// </summary>
        public async Task<List<Msg_Action>> PerformReceiveContainerBackOperation()
        {
            // Passed unchanged as the last argument of Receive_Back; it is not set to true
            // anywhere in this method.
            bool soh = false;

            try
            {
                ReceiveObject receiveObject = new ReceiveObject();
                Receive_Units receive_Unit = new Receive_Units();
                receiveObject.gbUnitAutoCreateFlag = false;
                receiveObject.storageUnit = this.StorageUnit;
                receiveObject.storageUnitObject = this.StorageUnitObject;
                receiveObject.storageUnitType = this.StorageUnitType;
                receiveObject.zoneToReceiveTo = this.MoveZone;
                // The reason code is an empty string with the description "Ok", so the receive
                // goes ahead without asking the user for a reason.
                receiveObject.ReasonCode = new HZP_Received_Unit_Reasons() { HZ_ReasonCode = "", HZ_Description = "Ok" };
                return await receive_Unit.Receive_Back(receiveObject, Globals.user, soh);
            }
            catch (Exception Ex)
            {
                var errorMsgs = new List<Msg_Action>();
                errorMsgs.Add(new Msg_Action() { Style = (int)HazMat.Utils.Helpers.eMSG_STYLE.MSG_MODAL_WINDOW_STYLE, Type = (int)HazMat.Utils.Helpers.eMSG_TYPE.MSG_ERROR, Message = "Exception witihn [CreateWasteViewModel.PerformReceiveContainerBackOperation()]. Ex = " + Ex.Message });
                return errorMsgs;
            }
        }

        /// <summary>
        /// Gathers the print settings from newWaste and returns the single message from
        /// PrintLablesForWaste. A printer or format that is null is sent as an empty string, so the
        /// printer call receives strings, not nulls. The site comes from the current user, and the
        /// label counts and internal/external flag come from newWaste.
        /// </summary>
        public async Task<Msg_Action> PrintLabels(string UnitId, string TrackingID)
        {
            PrintLablesForWaste printLablesForWaste = new PrintLablesForWaste();
            string UnitPrinter = "";
            string TrackingPrinter = "";
            string FormatNameToUse = "";

            if (newWaste.StorageUnitPrinter != null)
            {
                UnitPrinter = newWaste.StorageUnitPrinter.HZ_Printer;
            }
            if (newWaste.TrackingidPrinter != null)
            {
                TrackingPrinter = newWaste.TrackingidPrinter.HZ_Printer;
            }
            if (newWaste.gsParamLabelFormatName != null)
            {
                FormatNameToUse = newWaste.gsParamLabelFormatName;
            }

            return await printLablesForWaste.PrintLabels(UnitId, Globals.user.HZ_Site, UnitPrinter, newWaste.gsParamFLAGInternalExternalLabel, FormatNameToUse, newWaste.NumberOfUnitLabels, TrackingPrinter, newWaste.NumberOfTrackingIDLabels, TrackingID);
        }

        /// <summary>
        /// Being async void, this returns to the caller at its first await, and callers cannot
        /// await it or catch its exceptions. It does nothing unless AutoSyncAfterTrans_YN is
        /// exactly "Y". The stores are synced one after another: next ids, storage units, tracking
        /// ids, then system history.
        /// </summary>
        public async void SyncCreated()
        {
            IConnection connection = DependencyService.Get<IConnection>();



            if (Globals.AutoSyncAfterTrans_YN == "Y")
            {
                // On cellular, syncing needs AllowSyncOnCellular_YN set to "Y". On any other
                // connection type the second clause is true by itself. For example, cellular with
                // "N" skips the sync, while Wi-Fi with "N" still syncs.
                if ((Globals.AllowSyncOnCellular_YN == "Y" && connection.ActiveConnectionType() == ConnectionTypes.Cellular)
                    || connection.ActiveConnectionType() != ConnectionTypes.Cellular)
                {
                    await StoreManager.Client_NextIDsStore.SyncAsync();
                    await StoreManager.StorageUnitStore.SyncAsync();
                    await StoreManager.TrackingidStore.SyncAsync();
                    await StoreManager.SystemHistoryStore.SyncAsync();
                }
            }



        }

        /// <summary>
        /// Button text built from the TO_ZONE_TERM parameter. A null term concatenates as an empty
        /// string, giving "Move To ".
        /// </summary>
        public string MOVE_TERM
        {
            get { return "Move To " + newWaste.gsTO_ZONE_TERM; }
        }

        /// <summary>
        /// Like most properties below, this reads and writes newWaste directly and raises
        /// PropertyChanged only when the value differs. The record that CreateRecord posts is
        /// therefore exactly what the bindings last wrote.
        /// </summary>
        public HZP_Printers TrackingidPrinter
        {
            get
            {
                return newWaste.TrackingidPrinter;
            }
            set
            {
                if (newWaste.TrackingidPrinter != value)
                {
                    newWaste.TrackingidPrinter = value;
                    OnPropertyChanged();
                }
            }
        }

        /// <summary>
        /// Mirrors the AllowSelectLastWaste parameter. It is read-only because SetParams fixes the
        /// value.
        /// </summary>
        public bool LastWaste
        {
            get
            {
                return newWaste.gbAllowSelectLastWaste;
            }
        }

        public bool AutoGenStorageUnit
        {
            get
            {
                // Mirrors the AUTOSTORAGEUNIT parameter. ShowTheContainerScanButton below is its
                // inverse, so scanning is offered only when units are not auto-created.
                return newWaste.gbParamFLAGAutoCreateStorageUnit;
            }
        }

        public bool ShowTheContainerScanButton
        {
            get
            {
                return !newWaste.gbParamFLAGAutoCreateStorageUnit;
            }
        }

        /// <summary>
        /// Unlike the neighbouring properties, this is stored on the view model itself rather than
        /// in newWaste, and changing it raises no event.
        /// </summary>
        public HZP_Scales SelectedScale { get; set; }

        /// <summary>
        /// The count of tracked-item labels that PrintLabels passes to the printer. It is separate
        /// from giParamNumTrckdItemLabels, which SetParams fills from the NumTrckdItemLabels
        /// parameter.
        /// </summary>
        public int NumberOfTrackingIDLabels
        {
            get
            {
                return newWaste.NumberOfTrackingIDLabels;
            }

            set
            {
                var tmp = newWaste.NumberOfTrackingIDLabels;
                if (tmp != value)
                {
                    newWaste.NumberOfTrackingIDLabels = value;
                    OnPropertyChanged("NumberOfTrackingIDLabels");
                }
            }
        }

        public HZP_Printers StorageUnitPrinter
        {
            get
            {
                return newWaste.StorageUnitPrinter;
            }
            set
            {
                if (newWaste.StorageUnitPrinter != value)
                {
                    newWaste.StorageUnitPrinter = value;
                    OnPropertyChanged();
                }
            }
        }

        /// <summary>
        /// The count of storage-unit labels that PrintLabels sends to the unit printer.
        /// </summary>
        public int NumberOfUnitLabels
        {
            get
            {
                return newWaste.NumberOfUnitLabels;
            }

            set
            {
                var tmp = newWaste.NumberOfUnitLabels;
                if (tmp != value)
                {
                    newWaste.NumberOfUnitLabels = value;
                    OnPropertyChanged("NumberOfUnitLabels");
                }
            }
        }

        /// <summary>
        /// Nullable&lt;DateTime&gt; comparison with != treats two nulls as equal, so clearing a
        /// date that is already empty raises no event.
        /// </summary>
        public DateTime? ComplianceDate
        {
            get
            {
                return newWaste.ComplianceDate;
            }
            set
            {
                DateTime? tmp = newWaste.ComplianceDate;
                if (tmp != value)
                {
                    newWaste.ComplianceDate = value;
                    OnPropertyChanged("ComplianceDate");
                }
            }
        }

        public string SampleRef
        {
            get
            {
                return newWaste.SampleRef;
            }

            set
            {
                var tmp = newWaste.SampleRef;
                if (tmp != value)
                {
                    newWaste.SampleRef = value;
                    OnPropertyChanged("SampleRef");
                }
            }
        }

        public string LotNumb
        {
            get
            {
                return newWaste.LotNumb;
            }

            set
            {
                var tmp = newWaste.LotNumb;
                if (tmp != value)
                {
                    newWaste.LotNumb = value;
                    OnPropertyChanged("LotNumb");
                }
            }
        }


        public string Order
        {
            get
            {
                return newWaste.Order;
            }

            set
            {
                var tmp = newWaste.Order;
                if (tmp != value)
                {
                    newWaste.Order = value;
                    OnPropertyChanged("Order");
                }
            }
        }

        public HZP_Projects Project
        {
            get
            {
                return newWaste.Project;
            }
            set
            {
                if (newWaste.Project != value)
                {
                    newWaste.Project = value;
                    OnPropertyChanged();
                }
            }
        }

        public string UserComment
        {
            get
            {
                return newWaste.UserComment;
            }

            set
            {
                var tmp = newWaste.UserComment;
                if (tmp != value)
                {
                    newWaste.UserComment = value;
                    OnPropertyChanged("UserComment");
                }
            }
        }

        /// <summary>
        /// The unit id as typed or scanned. It is kept apart from StorageUnitObject, which is set
        /// only when the id resolves to a stored unit. CreateRecord falls back to this string to
        /// resolve the unit after posting.
        /// </summary>
        public string StorageUnit
        {
            get
            {
                return newWaste.storageUnit;
            }

            set
            {
                var tmp = newWaste.storageUnit;
                if (tmp != value)
                {
                    newWaste.storageUnit = value;
                    OnPropertyChanged("StorageUnit");
                }
            }
        }

        /// <summary>
        /// The setter re-runs the cross-reference weight lookup, because the default weight depends
        /// on the waste code as well as the unit type. That lookup is async void, so it can finish
        /// after this setter has returned.
        /// </summary>
        public HZP_Waste_Master WasteCode
        {
            get
            {
                return newWaste.wasteCode;
            }
            set
            {
                if (newWaste.wasteCode != value)
                {
                    newWaste.wasteCode = value;
                    OnPropertyChanged();
                    Retrieve_XRefWeight_For_UnitType_WasteProfile(forceRefresh);
                }
            }
        }

        /// <summary>
        /// The site of the resolved unit or history record. A placeholder is used when the site id
        /// matches no stored site, and null when no unit or history was found.
        /// </summary>
        HZP_Site _ContainersSiteObject;
        public HZP_Site ContainersSiteObject
        {
            get
            {
                return _ContainersSiteObject;
            }
            set
            {
                _ContainersSiteObject = value;
            }
        }

        /// <summary>
        /// Takes the first site matching the id. If none matches, it builds a placeholder HZP_Site
        /// that carries the raw id and a localized message with the id inserted, so the screen
        /// still has a site to show. It returns true whenever it completes.
        /// </summary>
        async Task<bool> SetContainerSiteObjectFromContainersSiteID(string SiteID)
        {
            var tmp = await StoreManager.SiteStore.GetSiteByString(SiteID);
            ContainersSiteObject = tmp.FirstOrDefault();
            if (ContainersSiteObject == null)
            {
                var dummy = new HZP_Site();
                dummy.HZ_Site = SiteID;
                dummy.HZ_Description = string.Format(Localize.GetString("MSG_X_Could_not_resolve_the_Site_description", ""), SiteID);
                ContainersSiteObject = dummy;
            }
            return true;
        }

        /// <summary>
        /// Assigning a unit asks cUnit for the quantified status of its waste before recomputing
        /// the current weight, because calculateCurrentWeightInUnit branches on that status. Tare,
        /// capacity and load limit are re-derived in the StorageUnitType setter and the Determine
        /// methods, not here.
        /// </summary>
        public HZP_Storage_Units StorageUnitObject
        {
            get
            {
                return newWaste.storageUnitObject;
            }
            set
            {
                if (newWaste.storageUnitObject != value)
                {
                    newWaste.storageUnitObject = value;

                    if (value == null)
                    {
                        // Clearing the unit resets the status to empty. The status also drives
                        // MaxCapacityOrLoadLimit_Text, AllowCreateQuantified and
                        // AllowPercentageEstimateOfUnitOrUnitTypesMaxCapacity. The weight
                        // calculation then sets CurrentWeightInUnit to null because there is no
                        // unit.
                        QuantifiedStatusOfWasteInUnit = eUnitWasteQuantifiedStatus.ContainsNoTrackedItem;
                        calculateCurrentWeightInUnit();
                    }
                    else
                    {
                        eUnitWasteQuantifiedStatus val = eUnitWasteQuantifiedStatus.ContainsNoTrackedItem;
                        cUnit.Unit_WhatIsQuantifiedStatusOfWasteInUnit(newWaste.storageUnitObject.HZ_Unit, ref val);
                        QuantifiedStatusOfWasteInUnit = val;
                        calculateCurrentWeightInUnit();
                    }
                }

            }
        }
        /// <summary>
        /// The latest history record for a unit id, set by setStorageUnitFromHistoryByString. It
        /// raises no change event.
        /// </summary>
        HZP_Storage_Unit_History _StorageUnitHistoryObject;
        public HZP_Storage_Unit_History StorageUnitHistoryObject
        {
            get
            {
                return _StorageUnitHistoryObject;
            }
            set
            {
                _StorageUnitHistoryObject = value;
            }
        }

        /// <summary>
        /// Changing the type starts the default-weight lookup and re-derives tare, capacity and
        /// load limit. It then refreshes the texts that depend on them and recomputes the quantity
        /// and projections against the new limits. A null type clears all three flags, and their
        /// setters clear the related values.
        /// </summary>
        public HZP_Storage_Unit_Types StorageUnitType
        {
            get
            {
                return newWaste.storageUnitType;
            }
            set
            {
                if (newWaste.storageUnitType != value)
                {
                    newWaste.storageUnitType = value;
                    Retrieve_XRefWeight_For_UnitType_WasteProfile(forceRefresh);
                    if (value == null)
                    {
                        UnitOrUnitTypeHasTareWeight = false;
                        UnitOrUnitTypeHasMaxCapacity = false;
                        UnitOrUnitTypeHasPercentageLoadLimit = false;
                    }
                    else
                    {
                        // Tare must be decided before capacity.
                        // DetermineIfUnitOrUnitTypeHasMaxCapacity reaches
                        // SetMaxCapacityInCreateWasteUOM through the MaxCapacityInTareUOM setter,
                        // and that method needs the tare flag and tare UOM already in place.
                        // Otherwise the capacity in the create-waste UOM stays null.
                        DetermineIfUnitOrUnitTypeHasTareWeight();
                        DetermineIfUnitOrUnitTypeHasMaxCapacity();
                        DetermineIfUnitOrUnitTypeHasPercentageLoadLimit();
                    }
                    OnPropertyChanged();
                    OnPropertyChanged("TareWeightText");
                    OnPropertyChanged("MaxCapacityOrLoadLimit_Text");
                    calculateQtyToTransactAndProjectedWeightInUnit();
                }
            }
        }
        /// <summary>
        /// The zone type of MoveZone, loaded by setZoneTypeObject. DisplayComplianceDatePicker
        /// reads it, so it should be loaded before that check or the zone-based rules are skipped.
        /// </summary>
        HZP_Zone_Types _ZoneTypeObject;
        public HZP_Zone_Types ZoneTypeObject
        {
            get
            {
                return _ZoneTypeObject;
            }
            set
            {
                _ZoneTypeObject = value;
            }
        }

        /// <summary>
        /// The ?. operator passes a null zone-type name to the store when no MoveZone is chosen.
        /// The result is stored as is and the method returns true.
        /// </summary>
        public async Task<bool> setZoneTypeObject()
        {
            var tmp = await StoreManager.ZoneTypesStore.GetZoneTypeByName(MoveZone?.HZ_ZoneType);
            ZoneTypeObject = tmp;
            return true;
        }

        /// <summary>
        /// Shows the date picker only when the PROMPTFORWASTEDATE or WasteDateIfNotAccumu parameter
        /// is set. It then requires one of three things: a bulk unit type, a compliance zone type,
        /// or (with WasteDateIfNotAccumu) a zone type that is not an accumulation zone. For
        /// example, with only WasteDateIfNotAccumu set and a zone type whose HZ_AccumulationZone_YN
        /// is "N", the picker shows. With no ZoneTypeObject loaded, only the bulk rule can apply.
        /// </summary>
        public bool DisplayComplianceDatePicker()
        {
            if (newWaste.gbParamPromptForWasteDate || newWaste.gbWasteDateIfNotAccumu)
            {
                if (newWaste.storageUnitType != null && newWaste.storageUnitType.HZ_IsBulk_YN != null && newWaste.storageUnitType.HZ_IsBulk_YN.ToUpper() == "Y")
                {
                    return true;
                }
                else
                {
                    if (ZoneTypeObject != null && ZoneTypeObject.HZ_ComplianceZone != null && ZoneTypeObject.HZ_ComplianceZone.ToUpper() == "Y")
                    {
                        return true;
                    }
                    else
                    {
                        if (newWaste.gbWasteDateIfNotAccumu && ZoneTypeObject != null && ZoneTypeObject.HZ_AccumulationZone_YN != null && ZoneTypeObject.HZ_AccumulationZone_YN.ToUpper() != "Y")
                        {
                            return true;
                        }
                    }
                }
            }
            return false;
        }

        /// <summary>
        /// The default weight and UOM for the current unit type and waste pair, used to pre-fill
        /// the quantities of an empty unit.
        /// </summary>
        HZP_XRef_Unit_Types_Weight _XRef_Unit_Types_Weight;
        public HZP_XRef_Unit_Types_Weight XRef_Unit_Types_Weight
        {
            get
            {
                return _XRef_Unit_Types_Weight;
            }
            set
            {
                _XRef_Unit_Types_Weight = value;
            }
        }

        /// <summary>
        /// The forceRefresh parameter hides the field of the same name. This method is async void,
        /// so the setters that call it continue before the lookup completes. A missing waste code
        /// passes null to the store, whose lookup then matches the unit type with a null waste.
        /// </summary>
        async void Retrieve_XRefWeight_For_UnitType_WasteProfile(bool forceRefresh)
        {
            if (StorageUnitType == null)
            {
                XRef_Unit_Types_Weight = null;
                return;
            }

            string wasteToUse = null;
            if (WasteCode != null)
            {
                wasteToUse = WasteCode.HZ_Waste;
            }

            var xref = await StoreManager.XRef_Unit_Types_WeightStore.GetBy_UnitTypeAndWaste_OrUnitTypeAndNullWaste(forceRefresh, StorageUnitType.HZ_UnitType, wasteToUse);
            // The store result is cast to a list and the first row taken. With no row, the
            // reference is null and the defaulting below changes nothing.
            XRef_Unit_Types_Weight = ((List<HZP_XRef_Unit_Types_Weight>)xref).FirstOrDefault();

            DefaultTheTotalOrAdditionalWeightForAnEmptyUnit();
        }

        /// <summary>
        /// True only when a tare is defined and the tare UOM equals the chosen UOM, compared
        /// case-insensitively after trimming. For example, "KG " and "kg" match. Without a tare
        /// this is false even if the units agree.
        /// </summary>
        bool CreateWasteUOMisTareUOM()
        {
            if (UnitOrUnitTypeHasTareWeight && UOM != null && TareUOMOfUnitOrUnitType.ToUpper().Trim() == UOM.HZ_UOM.ToUpper().Trim())
            {
                return true;
            }
            return false;
        }

        /// <summary>
        /// The percentage UOM in Globals marks the waste as unquantified. Any other UOM, or none at
        /// all, means the waste is quantified.
        /// </summary>
        public bool IsCreatingUnquantifiedWaste()
        {
            if (UOM != null && UOM.HZ_UOM.ToUpper().Trim() == Globals.PercentageUom.ToUpper().Trim())
            {
                return true;
            }
            else
            {
                return false;
            }
        }

        /// <summary>
        /// A unit that already holds quantified waste allows more. If the applet locks the UOM to
        /// the percentage UOM, quantified entry is refused. An empty unit allows it, and any other
        /// status refuses it. gsWasteUOM must equal the upper-case, trimmed percentage UOM exactly
        /// for the lock to count.
        /// </summary>
        public bool AllowCreateQuantified()
        {
            if (QuantifiedStatusOfWasteInUnit == eUnitWasteQuantifiedStatus.Quantified)
            {
                return true;
            }
            if (newWaste.gbWasteUOMMayNotChange && newWaste.gsWasteUOM != null && newWaste.gsWasteUOM != "")
            {
                if (newWaste.gsWasteUOM == Globals.PercentageUom.ToUpper().Trim()) // % is the agreed unit for saving unqualified waste, empty being not selected.
                {
                    return false;
                }
            }

            if (QuantifiedStatusOfWasteInUnit == eUnitWasteQuantifiedStatus.ContainsNoTrackedItem)
            {
                return true;
            }
            return false;
        }

        /// <summary>
        /// Unquantified contents never allow a capacity estimate. Quantified contents allow it when
        /// a capacity exists. The percentage-UOM lock refuses it next, and an empty unit with a
        /// capacity allows it. Every other case refuses it.
        /// </summary>
        public bool AllowPercentageEstimateOfUnitOrUnitTypesMaxCapacity()
        {
            if (QuantifiedStatusOfWasteInUnit == eUnitWasteQuantifiedStatus.UnQuantified)
            {
                return false;
            }
            if (UnitOrUnitTypeHasMaxCapacity && QuantifiedStatusOfWasteInUnit == eUnitWasteQuantifiedStatus.Quantified)
            {
                return true;
            }

            // if unit is quantified but the waste must be unquantified, then we cant allow an estimate of max capacity.
            if (newWaste.gbWasteUOMMayNotChange && newWaste.gsWasteUOM != null && newWaste.gsWasteUOM != "")
            {
                if (newWaste.gsWasteUOM == Globals.PercentageUom.ToUpper().Trim()) // % is the agreed unit for saving unqualified waste.
                {
                    return false;
                }
            }

            if (UnitOrUnitTypeHasMaxCapacity && QuantifiedStatusOfWasteInUnit == eUnitWasteQuantifiedStatus.ContainsNoTrackedItem)
            {
                return true;
            }


            return false;
        }

        /// <summary>
        /// Setting the flag false clears the tare weight and UOM, so stale values from an earlier
        /// unit are not used. Setting it true leaves them alone, which is why
        /// DetermineIfUnitOrUnitTypeHasTareWeight assigns the values before the flag.
        /// </summary>
        bool _UnitOrUnitTypeHasTareWeight;
        public bool UnitOrUnitTypeHasTareWeight
        {
            get
            {
                return _UnitOrUnitTypeHasTareWeight;
            }
            set
            {
                _UnitOrUnitTypeHasTareWeight = value;
                if (value == false)
                {
                    TareWeightOfUnitOrUnitType = null;
                    TareUOMOfUnitOrUnitType = null;
                }
            }
        }
        /// <summary>
        /// Setting the flag false clears both capacity figures.
        /// DetermineIfUnitOrUnitTypeHasMaxCapacity sets this flag before assigning the capacity,
        /// because the capacity setter reads it.
        /// </summary>
        bool _UnitOrUnitTypeHasMaxCapacity;
        bool UnitOrUnitTypeHasMaxCapacity
        {
            get
            {
                return _UnitOrUnitTypeHasMaxCapacity;
            }
            set
            {
                _UnitOrUnitTypeHasMaxCapacity = value;
                if (value == false)
                {
                    MaxCapacityInTareUOM = null;
                    MaxCapacityInCreateWasteUOM = null;
                }
            }
        }
        /// <summary>
        /// Setting the flag false clears the percentage load limit used by
        /// MaxCapacityOrLoadLimit_Text and the colour checks for unquantified waste.
        /// </summary>
        bool _UnitOrUnitTypeHasPercentageLoadLimit;
        bool UnitOrUnitTypeHasPercentageLoadLimit
        {
            get
            {
                return _UnitOrUnitTypeHasPercentageLoadLimit;
            }
            set
            {
                _UnitOrUnitTypeHasPercentageLoadLimit = value;
                if (value == false)
                {
                    PercentageLoadLimit = null;
                }
            }
        }

        /// <summary>
        /// The capacity exactly as stored on the unit or its type, in the tare UOM. The setter
        /// keeps MaxCapacityInCreateWasteUOM in step: null clears it, and a value is converted into
        /// the chosen UOM.
        /// </summary>
        decimal? _MaxCapacityInTareUOM;
        decimal? MaxCapacityInTareUOM
        {
            get
            {
                return _MaxCapacityInTareUOM;
            }
            set
            {
                if (value == null)
                {
                    _MaxCapacityInTareUOM = null;
                    MaxCapacityInCreateWasteUOM = null;
                }
                else
                {
                    _MaxCapacityInTareUOM = value;
                    SetMaxCapacityInCreateWasteUOM();
                }
            }

        }

        decimal? _PercentageLoadLimit;
        decimal? PercentageLoadLimit
        {
            get
            {
                return _PercentageLoadLimit;
            }
            set
            {
                _PercentageLoadLimit = value;
            }
        }

        /// <summary>
        /// Fills the capacity in the chosen UOM only when a capacity, a tare (for its UOM) and a
        /// chosen UOM all exist. Otherwise it sets null, and the texts fall back to the tare UOM.
        /// For example, a capacity of 200 with tare UOM KG and chosen UOM KG is copied as 200. A
        /// different UOM goes through ConvertUom.
        /// </summary>
        private void SetMaxCapacityInCreateWasteUOM()
        {
            if (UnitOrUnitTypeHasMaxCapacity == true && UnitOrUnitTypeHasTareWeight == true && UOM != null)
            {
                if (TareUOMOfUnitOrUnitType.ToUpper().Trim() == UOM.HZ_UOM.ToUpper().Trim())
                {
                    MaxCapacityInCreateWasteUOM = MaxCapacityInTareUOM;
                }
                else
                {
                    MaxCapacityInCreateWasteUOM = ConvertUom(TareUOMOfUnitOrUnitType, UOM.HZ_UOM, MaxCapacityInTareUOM.Value);
                }
            }
            else
            {
                MaxCapacityInCreateWasteUOM = null;
            }

        }
        /// <summary>
        /// The capacity in the chosen UOM. The projected-weight colours compare against it, and the
        /// percentage estimates multiply from it when the chosen UOM differs from the tare UOM.
        /// </summary>
        decimal? _MaxCapacityInCreateWasteUOM;
        decimal? MaxCapacityInCreateWasteUOM
        {
            get
            {
                return _MaxCapacityInCreateWasteUOM;
            }
            set
            {
                _MaxCapacityInCreateWasteUOM = value;
            }
        }

        /// <summary>
        /// A resolved unit's own HZ_MaxQty wins. When it is null, the unit type with the same name
        /// in UnitTypes supplies the capacity. With no unit, the selected type supplies it. Only a
        /// value above zero counts as a capacity. The result is built in locals and assigned once
        /// at the end.
        /// </summary>
        public void DetermineIfUnitOrUnitTypeHasMaxCapacity()
        {
            bool _UnitOrUnitTypeHasMaxCapacity = false;
            decimal? _MaxCapacityInTareUOM = null;

            if (StorageUnitObject != null)
            {
                if (StorageUnitObject.HZ_MaxQty == null)
                {
                    // Finds the unit's type by name in UnitTypes, which must already be loaded by
                    // ExecuteLoadAllCommandAsync or setStorageUnitTypeByString. An empty list
                    // gives no fallback and therefore no capacity.
                    var unitType = UnitTypes.Where(u => u.HZ_UnitType.ToUpper().Trim() == StorageUnitObject.HZ_UnitType.ToUpper()).FirstOrDefault();
                    if (unitType != null && unitType.HZ_MaxQty > 0)
                    {
                        _MaxCapacityInTareUOM = unitType.HZ_MaxQty;
                        _UnitOrUnitTypeHasMaxCapacity = true;
                    }
                }
                else if (StorageUnitObject.HZ_MaxQty > 0)
                {
                    // A unit whose own value is zero or below has no capacity and does not fall
                    // back to its type.
                    _MaxCapacityInTareUOM = StorageUnitObject.HZ_MaxQty;
                    _UnitOrUnitTypeHasMaxCapacity = true;
                }
            }
            else if (StorageUnitType != null)
            {
                if (StorageUnitType.HZ_MaxQty > 0)
                {
                    _MaxCapacityInTareUOM = StorageUnitType.HZ_MaxQty;
                    _UnitOrUnitTypeHasMaxCapacity = true;
                }
            }

            // The flag is assigned first. The MaxCapacityInTareUOM setter calls
            // SetMaxCapacityInCreateWasteUOM, which only converts while the flag is true.
            UnitOrUnitTypeHasMaxCapacity = _UnitOrUnitTypeHasMaxCapacity;
            MaxCapacityInTareUOM = _MaxCapacityInTareUOM;

        }

        /// <summary>
        /// Uses the same precedence as capacity: the unit's own HZ_PercentLoadLimit, then its
        /// type's when the unit's is null, then the selected type when there is no unit. Only
        /// values above zero count, and a unit value of zero or below does not fall back.
        /// </summary>
        public void DetermineIfUnitOrUnitTypeHasPercentageLoadLimit()
        {
            bool _UnitOrUnitTypeHasPercentageLoadLimit = false;
            decimal? _PercentageLoadLimit = null;

            if (StorageUnitObject != null)
            {
                if (StorageUnitObject.HZ_PercentLoadLimit == null)
                {
                    var unitType = UnitTypes.Where(u => u.HZ_UnitType.ToUpper().Trim() == StorageUnitObject.HZ_UnitType.ToUpper()).FirstOrDefault();
                    if (unitType != null)
                    {
                        if (unitType.HZ_PercentLoadLimit > 0)
                        {
                            _PercentageLoadLimit = unitType.HZ_PercentLoadLimit;
                            _UnitOrUnitTypeHasPercentageLoadLimit = true;
                        }
                    }
                }
                else if (StorageUnitObject.HZ_PercentLoadLimit > 0)
                {
                    _PercentageLoadLimit = StorageUnitObject.HZ_PercentLoadLimit;
                    _UnitOrUnitTypeHasPercentageLoadLimit = true;
                }
            }
            else if (StorageUnitType != null)
            {
                if (StorageUnitType.HZ_PercentLoadLimit > 0)
                {
                    _PercentageLoadLimit = StorageUnitType.HZ_PercentLoadLimit;
                    _UnitOrUnitTypeHasPercentageLoadLimit = true;
                }
            }

            // The flag is assigned before the value, because setting the flag false would clear
            // any limit written earlier.
            UnitOrUnitTypeHasPercentageLoadLimit = _UnitOrUnitTypeHasPercentageLoadLimit;
            PercentageLoadLimit = _PercentageLoadLimit;
        }

        /// <summary>
        /// The tare weight and tare UOM taken from the unit or its type. They are also the base
        /// unit for capacity, since capacities are stored in the tare UOM.
        /// </summary>
        decimal? _TareWeightOfUnitOrUnitType;
        decimal? TareWeightOfUnitOrUnitType
        {
            get
            {
                return _TareWeightOfUnitOrUnitType;
            }
            set
            {
                _TareWeightOfUnitOrUnitType = value;
            }
        }
        string _TareUOMOfUnitOrUnitType;
        string TareUOMOfUnitOrUnitType
        {
            get
            {
                return _TareUOMOfUnitOrUnitType;
            }
            set
            {
                _TareUOMOfUnitOrUnitType = value;
            }
        }

        /// <summary>
        /// A resolved unit supplies its own tare only when both its weight and UOM are non-null.
        /// Otherwise its type, found by name in UnitTypes, supplies it when the type's tare UOM is
        /// not blank. With no unit, the selected type is checked the same way.
        /// </summary>
        public void DetermineIfUnitOrUnitTypeHasTareWeight()
        {
            bool _UnitOrUnitTypeHasTareWeight = false;

            if (StorageUnitObject == null)
            {
                if (StorageUnitType != null)
                {
                    if (StorageUnitType.HZ_TareUOM != null && StorageUnitType.HZ_TareUOM.Trim() != "")
                    {
                        TareWeightOfUnitOrUnitType = StorageUnitType.HZ_Tare;
                        TareUOMOfUnitOrUnitType = StorageUnitType.HZ_TareUOM;
                        _UnitOrUnitTypeHasTareWeight = true;
                    }
                }
            }
            else
            {
                if (StorageUnitObject.HZ_Tare != null && StorageUnitObject.HZ_TareUOM != null)
                {
                    TareWeightOfUnitOrUnitType = StorageUnitObject.HZ_Tare;
                    TareUOMOfUnitOrUnitType = StorageUnitObject.HZ_TareUOM;
                    _UnitOrUnitTypeHasTareWeight = true;
                }
                else
                {
                    var unitType = UnitTypes.Where(u => u.HZ_UnitType.ToUpper().Trim() == StorageUnitObject.HZ_UnitType.ToUpper()).FirstOrDefault();
                    if (unitType != null)
                    {
                        if (unitType.HZ_TareUOM != null && unitType.HZ_TareUOM.Trim() != "")
                        {
                            TareWeightOfUnitOrUnitType = unitType.HZ_Tare;
                            TareUOMOfUnitOrUnitType = unitType.HZ_TareUOM;
                            _UnitOrUnitTypeHasTareWeight = true;
                        }
                    }
                }

            }
            // The flag is set last, so a false result also clears tare values left over from an
            // earlier unit or type.
            UnitOrUnitTypeHasTareWeight = _UnitOrUnitTypeHasTareWeight;
        }

        /// <summary>
        /// With a tare, the weight and UOM are joined by a space and placed into a localized
        /// format. For example, 5 and "kg" are inserted as "5 kg".
        /// </summary>
        public string TareWeightText
        {
            get
            {
                if (UnitOrUnitTypeHasTareWeight == false)
                    return Localize.GetString("No_Tare_Defined");
                else
                    return string.Format(Localize.GetString("Weight_Includes_Tare_of_X", ""), TareWeightOfUnitOrUnitType.Value + " " + TareUOMOfUnitOrUnitType);
            }
        }

        /// <summary>
        /// The "?" suffix is kept while OfCapEnabled is true and dropped otherwise. The unit's own
        /// capacity is quoted when set, else its type's. For example, MaxQty 200 with tare UOM "kg"
        /// gives "Record as % of Unit Capacity (200 KG)?".
        /// </summary>
        public string StorageUnitCapacityText
        {
            get
            {
                string str1 = "?";
                if (OfCapEnabled == false)
                {
                    str1 = "";
                }
                if (StorageUnitObject != null)
                {
                    if (StorageUnitObject.HZ_MaxQty != null)
                        return "Record as % of Unit Capacity (" + StorageUnitObject.HZ_MaxQty + " " + StorageUnitObject.HZ_TareUOM.ToUpper().Trim() + ")" + str1;
                    else
                        return "Record as % of Unit Capacity (" + StorageUnitType.HZ_MaxQty + " " + StorageUnitType.HZ_TareUOM.ToUpper().Trim() + ")" + str1;
                }
                else
                {
                    if (StorageUnitType != null)
                        return "Record as % of Unit Capacity (" + StorageUnitType.HZ_MaxQty + " " + StorageUnitType.HZ_TareUOM.ToUpper() + ")" + str1;
                    else
                        return "Record as % of Unit Capacity" + str1;
                }
            }
        }

        /// <summary>
        /// For unquantified waste, shows the percentage load limit, defaulting to 100 %. With an
        /// existing unit, this applies only while the unit is empty or already unquantified. For
        /// quantified waste, shows the maximum capacity, and only when a capacity exists and the
        /// unit is empty or quantified. Any other combination yields an empty string.
        /// </summary>
        public string MaxCapacityOrLoadLimit_Text
        {
            get
            {
                string ret_Val = "";
                if (IsCreatingUnquantifiedWaste())
                {
                    if (StorageUnitObject != null)
                    {
                        if (QuantifiedStatusOfWasteInUnit == eUnitWasteQuantifiedStatus.ContainsNoTrackedItem || QuantifiedStatusOfWasteInUnit == eUnitWasteQuantifiedStatus.UnQuantified)
                        {
                            if (UnitOrUnitTypeHasPercentageLoadLimit == true)
                            {
                                // Rounds to two places with halves rounded away from zero, then
                                // formats with "N". For example, a limit of 80 reads "Load Limit:
                                // 80.00 %" in an English culture.
                                ret_Val = "Load Limit: " + Math.Round(PercentageLoadLimit.Value, 2, MidpointRounding.AwayFromZero).ToString("N").Trim() + " %";
                            }
                            else
                            {
                                ret_Val = "Load Limit: 100 %";
                            }
                        }
                    }
                    else
                    {
                        if (UnitOrUnitTypeHasPercentageLoadLimit == true)
                        {
                            ret_Val = "Load Limit: " + Math.Round(PercentageLoadLimit.Value, 2, MidpointRounding.AwayFromZero).ToString("N").Trim() + " %";
                        }
                        else
                        {
                            ret_Val = "Load Limit: 100 %";
                        }
                    }
                }
                else
                {
                    if (StorageUnitObject != null)
                    {
                        if ((QuantifiedStatusOfWasteInUnit == eUnitWasteQuantifiedStatus.ContainsNoTrackedItem
                            || QuantifiedStatusOfWasteInUnit == eUnitWasteQuantifiedStatus.Quantified)
                            && UnitOrUnitTypeHasMaxCapacity == true)
                        {
                            if (CreateWasteUOMisTareUOM() == true) // (create waste uom is same as the tare uom).
                            {
                                // When the chosen UOM is the tare UOM, the capacity appears once,
                                // in lower case, such as "Max. 200.00 kg".
                                ret_Val = "Max. " + Math.Round(MaxCapacityInTareUOM.Value, 2, MidpointRounding.AwayFromZero).ToString("N").Trim() + " " + TareUOMOfUnitOrUnitType.ToLower();
                            }
                            else
                            {
                                if (MaxCapacityInCreateWasteUOM != null)
                                {
                                    // When the UOMs differ and a converted capacity exists, the
                                    // converted figure comes first with the original tare-UOM
                                    // figure in brackets, separated by two spaces. Without a
                                    // converted figure, only the tare-UOM capacity is shown.
                                    ret_Val = "Max. " + Math.Round(MaxCapacityInCreateWasteUOM.Value, 2, MidpointRounding.AwayFromZero).ToString("N").Trim() + " " + UOM.HZ_UOM.ToLower() + "  (" + Math.Round(MaxCapacityInTareUOM.Value, 2, MidpointRounding.AwayFromZero).ToString("N").Trim() + " " + TareUOMOfUnitOrUnitType.ToLower() + ")";
                                }
                                else
                                {
                                    ret_Val = "Max. " + Math.Round(MaxCapacityInTareUOM.Value, 2, MidpointRounding.AwayFromZero).ToString("N").Trim() + " " + TareUOMOfUnitOrUnitType.ToLower();
                                }
                            }
                        }
                    }
                    else
                    {
                        if (UnitOrUnitTypeHasMaxCapacity == true)
                        {
                            if (CreateWasteUOMisTareUOM() == true) // (create waste uom is same as the tare uom).
                            {
                                ret_Val = "Max. " + Math.Round(MaxCapacityInTareUOM.Value, 2, MidpointRounding.AwayFromZero).ToString("N").Trim() + " " + TareUOMOfUnitOrUnitType.ToLower();
                            }
                            else
                            {
                                if (MaxCapacityInCreateWasteUOM != null)
                                {
                                    ret_Val = "Max. " + Math.Round(MaxCapacityInCreateWasteUOM.Value, 2, MidpointRounding.AwayFromZero).ToString("N").Trim() + " " + UOM.HZ_UOM.ToLower() + "  (" + Math.Round(MaxCapacityInTareUOM.Value, 2, MidpointRounding.AwayFromZero).ToString("N").Trim() + " " + TareUOMOfUnitOrUnitType.ToLower() + ")";
                                }
                                else
                                {
                                    ret_Val = "Max. " + Math.Round(MaxCapacityInTareUOM.Value, 2, MidpointRounding.AwayFromZero).ToString("N").Trim() + " " + TareUOMOfUnitOrUnitType.ToLower();
                                }
                            }
                        }
                    }
                }
                return ret_Val;
            }
        }

        /// <summary>
        /// A one-line summary of what will be created. It stays empty until a UOM is chosen and
        /// WasteQtyTotal is non-zero. Exact weights, estimates as a percentage of capacity, and
        /// everything else each get their own wording.
        /// </summary>
        public string overviewText
        {
            get
            {
                if (UOM == null)
                {
                    return "";
                }
                if (WasteQtyTotal == 0)
                {
                    return "";
                }
                var retVal = "";
                if (ExactWeightOrEstimate_Index == 0)
                {
                    // For exact weights that include tare, the gross amount entered and the tare
                    // are shown in brackets. For example, entering 65 kg against a 5 kg tare gives
                    // "Creating 60.00 kg (65.00 kg - 5 kg) of Waste into Unit". The unit's own
                    // tare is preferred, then its type's.
                    retVal = "Creating " + QtyToTransact.ToString("N") + " " + UOM.HZ_UOM;
                    if (IncTare)
                    {
                        if (StorageUnitObject != null)
                        {
                            if (StorageUnitObject.HZ_Tare != null)
                            {
                                retVal += " (" + WasteQtyAdditional.ToString("N") + " " + UOM.HZ_UOM + " - " + StorageUnitObject.HZ_Tare + " " + StorageUnitObject.HZ_TareUOM + ")";
                            }
                            else if (StorageUnitType != null)
                            {
                                retVal += " (" + WasteQtyAdditional.ToString("N") + " " + UOM.HZ_UOM + " - " + StorageUnitType.HZ_Tare + " " + StorageUnitType.HZ_TareUOM + ")";
                            }
                        }
                        else if (StorageUnitType != null)
                        {
                            retVal += " (" + WasteQtyAdditional.ToString("N") + " " + UOM.HZ_UOM + " - " + StorageUnitType.HZ_Tare + " " + StorageUnitType.HZ_TareUOM + ")";
                        }
                    }
                    if (StorageUnitObject != null)
                    {
                        retVal += " of Waste into Unit";
                    }
                    else
                    {
                        retVal += " of Waste into a new Unit";
                    }
                }
                else if (OfCap == true)
                {
                    // For estimates with OfCap ticked, the capacity is the unit's own HZ_MaxQty
                    // when set, otherwise its type's, together with that record's tare UOM. The
                    // current weight text is appended in the brackets.
                    string strUomType = "";
                    decimal max = 0;
                    if (StorageUnitObject != null)
                    {
                        if (StorageUnitObject.HZ_MaxQty != null)
                        {
                            max = StorageUnitObject.HZ_MaxQty.Value;
                            strUomType = StorageUnitObject.HZ_TareUOM;
                        }
                        else
                        {
                            max = StorageUnitType.HZ_MaxQty;
                            strUomType = StorageUnitType.HZ_TareUOM;
                        }
                    }
                    else
                    {
                        max = StorageUnitType.HZ_MaxQty;
                        strUomType = StorageUnitType.HZ_TareUOM;
                    }
                    retVal = "Creating " + QtyToTransact.ToString("N") + " " + UOM.HZ_UOM + " (" + _wasteQtyPercent + "% of " + max + " " + strUomType + " - " + CurrentWeightInUnit_Text + ")";
                    if (StorageUnitObject != null)
                    {
                        retVal += " into Unit";
                    }
                    else
                    {
                        retVal += " into new Unit";
                    }
                }
                else
                {
                    // The remaining case is described as unquantified waste: the percentage added
                    // and the fill percentage the unit will be set to.
                    retVal = "Creating Unquantified Waste.\n";
                    if (StorageUnitObject != null)
                    {
                        retVal += "Adding " + _wasteQtyPercent + "% to Unit\n";
                        retVal += "Setting Unit " + WasteQtyTotal + "% full.";
                    }
                    else
                    {
                        retVal += "Setting new Unit " + WasteQtyTotal + "% full.";
                    }
                }
                return retVal;
            }
        }

        /// <summary>
        /// The zone where the waste is created. ExecuteLoadAllCommandAsync and setWasteCodeByString
        /// read CreationZone.HZ_Zone and HZ_Waste, so it must be set, for example through
        /// setCreateZoneByString, before either runs.
        /// </summary>
        public HZP_Zone CreationZone
        {
            get
            {
                return newWaste.CreationZone;
            }

            set
            {
                if (newWaste.CreationZone != value)
                {
                    newWaste.CreationZone = value;
                    OnPropertyChanged();
                }
            }
        }

        /// <summary>
        /// The destination zone. setZoneTypeObject looks up its zone type, and
        /// PerformReceiveContainerBackOperation receives into it.
        /// </summary>
        public HZP_Zone MoveZone
        {
            get
            {
                return newWaste.MoveZone;
            }
            set
            {
                if (newWaste.MoveZone != value)
                {
                    newWaste.MoveZone = value;
                    OnPropertyChanged();
                }
            }
        }

        /// <summary>
        /// Changing the UOM invalidates everything measured in the old unit, so the setter resets
        /// the entries and re-derives the capacity and current weight in the new unit.
        /// </summary>
        public HZT_UOM_Types UOM
        {
            get
            {
                return newWaste.UOM;
            }
            set
            {
                if (newWaste.UOM != value)
                {
                    newWaste.UOM = value;
                    OnPropertyChanged();
                    // Both entries are reset to zero because they were expressed in the old UOM.
                    // Each reset triggers its own recalculation through the quantity setters.
                    WasteQtyAdditional = 0;
                    WasteQtyTotal = 0;
                    // The percentage UOM has no capacity conversion, so the capacity in the chosen
                    // UOM is recomputed only for quantified waste.
                    if (!IsCreatingUnquantifiedWaste())
                    {
                        SetMaxCapacityInCreateWasteUOM();
                    }
                    // Re-sums the unit's contents in the new UOM, which also recomputes the
                    // quantity and projected weights.
                    calculateCurrentWeightInUnit();
                    OnPropertyChanged("MaxCapacityOrLoadLimit_Text");
                }
            }
        }

        /// <summary>
        /// Pre-fills both quantities from the cross-reference weight, but only when the unit is
        /// empty or absent and a cross-reference exists. For example, with an empty unit and a
        /// cross-reference of 20 KG while L is chosen, the UOM becomes KG and both quantities
        /// become 20. A unit already holding 40 keeps the user's entries.
        /// </summary>
        public void DefaultTheTotalOrAdditionalWeightForAnEmptyUnit()
        {
            if (CurrentWeightInUnit != null)
            {
                if (CurrentWeightInUnit.Value > 0)
                {
                    return;
                }
            }
            if (XRef_Unit_Types_Weight == null)
            {
                return;
            }
            // The UOM is aligned first, so the default weight is in the matching unit. When
            // UOM_Types is already loaded, setUOMByString finishes synchronously, so the UOM
            // setter's reset of both quantities to zero happens before they are assigned below.
            if (UOM == null || UOM.HZ_UOM.ToUpper().Trim() != XRef_Unit_Types_Weight.HZ_UOM.ToUpper().Trim())
            {
                setUOMByString(XRef_Unit_Types_Weight.HZ_UOM);
            }

            WasteQtyAdditional = XRef_Unit_Types_Weight.HZ_Weight;
            WasteQtyTotal = XRef_Unit_Types_Weight.HZ_Weight;
        }


        /// <summary>
        /// The quantified status of the selected unit's contents. calculateCurrentWeightInUnit
        /// branches on it, and it decides which texts and options apply.
        /// </summary>
        public eUnitWasteQuantifiedStatus QuantifiedStatusOfWasteInUnit
        {
            get
            {
                return newWaste.QuantifiedStatusOfWasteInUnit;
            }
            set
            {
                if (newWaste.QuantifiedStatusOfWasteInUnit != value)
                {
                    newWaste.QuantifiedStatusOfWasteInUnit = value;
                    // when the unit holds unquantified waste, then we "hide" the requirement to quantify the weight.
                    if (newWaste.QuantifiedStatusOfWasteInUnit == eUnitWasteQuantifiedStatus.UnQuantified)
                    {
                        // This setter only hides these two sections. It does not show them again
                        // when the status moves away from UnQuantified.
                        ExactWeightOrEstimate_Visible = false; // can only estimate.
                        OnPropertyChanged("ExactWeightOrEstimate_Visible");

                        uomGroup_Visible = false; // no point in specifying a uom - we will determine this from the 'current volume'.
                        OnPropertyChanged("uomGroup_Visible");
                    }
                    OnPropertyChanged("MaxCapacityOrLoadLimit_Text");
                }
            }
        }

        /// <summary>
        /// For binding to the UI (WAY too complicated to bind to the newWaste.QtyToTransact
        /// </summary>
        public decimal QtyToTransact
        {
            // The setter raises no PropertyChanged. Anything displaying this value has to be
            // refreshed through other notifications.
            get
            {
                return newWaste.QtyToTransact;
            }

            set
            {
                if (newWaste.QtyToTransact != value)
                {
                    newWaste.QtyToTransact = value;
                }
            }
        }

        /// <summary>
        /// 0 = Exact List Box Item Index.
        /// 1 = Estimate List Box Item Index.
        /// </summary>
        int _ExactWeightOrEstimate_Index = 0;
        /// <summary>
        /// Switching between an exact weight (0) and an estimate (1) recalculates before notifying.
        /// In estimate mode, the entered figures are read as percentages of the unit's capacity.
        /// </summary>
        public int ExactWeightOrEstimate_Index
        {
            get
            {
                return _ExactWeightOrEstimate_Index;
            }
            set
            {
                if (_ExactWeightOrEstimate_Index != value)
                {
                    _ExactWeightOrEstimate_Index = value;
                    calculateQtyToTransactAndProjectedWeightInUnit();
                    OnPropertyChanged();
                }
            }
        }

        /// <summary>
        /// 0 = Additional Weight In List Box Item Index.
        /// 1 = Total Weight In  List Box Item Index.
        /// </summary>
        public int TotalWeightOrAdditional_Index
        {
            // With 0, the entered WasteQtyAdditional is added to what the unit holds. With 1, the
            // entered WasteQtyTotal is the unit's new total and the difference is created. For
            // example, a unit holding 40 with total 100 creates 60.
            get
            {
                return _TotalWeightOrAdditional_Index;
            }
            set
            {
                if (_TotalWeightOrAdditional_Index != value)
                {
                    _TotalWeightOrAdditional_Index = value;
                    OnPropertyChanged();
                    calculateQtyToTransactAndProjectedWeightInUnit();
                }
            }
        }

        /// <summary>
        /// Only stored and notified; changing it does not recalculate anything here.
        /// </summary>
        public int TotalEstimateOrAdditional_Index
        {
            get
            {
                return _TotalEstimateOrAdditional_Index;
            }
            set
            {
                if (_TotalEstimateOrAdditional_Index != value)
                {
                    _TotalEstimateOrAdditional_Index = value;
                    OnPropertyChanged();
                }
            }
        }

        /// <summary>
        /// This and the following flags are notify-on-change storage for showing, hiding and
        /// enabling parts of the form. In this class, only the QuantifiedStatusOfWasteInUnit setter
        /// changes two of them from code.
        /// </summary>
        bool _PercentFormVisible = false;
        public bool PercentFormVisible
        {
            get
            {
                return _PercentFormVisible;
            }
            set
            {
                if (_PercentFormVisible != value)
                {
                    _PercentFormVisible = value;
                    OnPropertyChanged();
                }
            }
        }


        public bool WeightFormVisible
        {
            get
            {
                return _WeightFormVisible;
            }
            set
            {
                if (_WeightFormVisible != value)
                {
                    _WeightFormVisible = value;
                    OnPropertyChanged();
                }
            }
        }

        public bool ExactWeightOrEstimate_Visible
        {
            get
            {
                return _ExactWeightOrEstimate_Visible;
            }
            set
            {
                if (_ExactWeightOrEstimate_Visible != value)
                {
                    _ExactWeightOrEstimate_Visible = value;
                    OnPropertyChanged();
                }
            }
        }

        public bool uomGroup_Visible
        {
            get
            {
                return _uomGroup_Visible;
            }
            set
            {
                if (_uomGroup_Visible != value)
                {
                    _uomGroup_Visible = value;
                    OnPropertyChanged();
                }
            }
        }

        public bool TotalEstimateOrAdditional_Visible
        {
            get
            {
                return _TotalEstimateOrAdditional_Visible;
            }
            set
            {
                if (_TotalEstimateOrAdditional_Visible != value)
                {
                    _TotalEstimateOrAdditional_Visible = value;
                    OnPropertyChanged();
                }
            }
        }


        bool _OfCap = false;

        /// <summary>
        /// true when checkbox is checked ... otherwise false.
        /// </summary>
        public bool OfCap
        {
            // Changing this does not trigger a recalculation. overviewText reads it to choose the
            // %-of-capacity wording when an estimate is being made.
            get
            {
                return _OfCap;
            }
            set
            {
                if (_OfCap != value)
                {
                    _OfCap = value;
                    OnPropertyChanged();
                }
            }
        }

        /// <summary>
        /// Also decides whether StorageUnitCapacityText ends with "?".
        /// </summary>
        public bool OfCapEnabled
        {
            get
            {
                return _OfCapEnabled;
            }
            set
            {
                if (_OfCapEnabled != value)
                {
                    _OfCapEnabled = value;
                    OnPropertyChanged();
                }
            }
        }

        public bool ShowOfCap
        {
            get
            {
                // only show the OfCap check box if...
                // this is a new storage unit, and its container type has a max weight.
                // OR, this is a storage unit (a record check more waste in).
                if (StorageUnitObject != null) // existing unit
                {
                    // An existing unit without its own capacity first checks its first tracked
                    // item. If that item was recorded in the percentage UOM, the unit holds
                    // unquantified waste and the capacity option is hidden. Otherwise the selected
                    // type's capacity decides.
                    if (StorageUnitObject.HZ_MaxQty == null)
                    {
                        var SUTs = TrackingIDs.Where(t => t.HZ_Unit.ToUpper().Trim() == StorageUnitObject.HZ_Unit.ToUpper());
                        if (SUTs.Count() > 0 && SUTs.FirstOrDefault().HZ_OriginalUOM.ToUpper().Trim() == Globals.PercentageUom.ToUpper().Trim())
                        {
                            return false;
                        }
                        else
                        {
                            if (StorageUnitType != null)
                            {
                                if (StorageUnitType.HZ_MaxQty > 0)
                                {
                                    return true;
                                }
                                else
                                {
                                    return false;
                                }
                            }
                            else
                            {
                                return false;
                            }
                        }
                    }
                    else
                    {
                        // A unit's own capacity hides the option only when it is exactly zero. Any
                        // other stored value shows it.
                        if (StorageUnitObject.HZ_MaxQty == 0)
                        {
                            return false;
                        }
                        else
                        {
                            return true;
                        }
                    }
                }
                else
                {
                    if (StorageUnitType != null)
                    {
                        if (StorageUnitType.HZ_MaxQty > 0)
                        {
                            return true;
                        }
                        else
                        {
                            return false;
                        }
                    }
                    else
                    {
                        return false;
                    }
                }

            }
        }

        decimal _WasteQtyAdditional = 0;

        /// <summary>
        /// The getter reports negative values as zero, but the raw value is kept. For example, -5
        /// is stored and read as 0, so every calculation uses 0. The setter recalculates before
        /// notifying, so bound projections are current when the entry's own change event fires.
        /// </summary>
        public decimal WasteQtyAdditional
        {
            get
            {
                if (_WasteQtyAdditional < 0)
                {
                    return 0;
                }
                return _WasteQtyAdditional;
            }
            set
            {
                if (_WasteQtyAdditional != value)
                {
                    _WasteQtyAdditional = value;
                    calculateQtyToTransactAndProjectedWeightInUnit();
                    OnPropertyChanged();
                }
            }
        }

        decimal _WasteQtyTotal = 0;

        /// <summary>
        /// Same clamping as WasteQtyAdditional. Depending on the mode, this is the unit's intended
        /// new total or, in estimate mode, a percentage of capacity.
        /// </summary>
        public decimal WasteQtyTotal
        {
            get
            {
                if (_WasteQtyTotal < 0)
                {
                    return 0;
                }
                return _WasteQtyTotal;
            }
            set
            {
                if (_WasteQtyTotal != value)
                {
                    _WasteQtyTotal = value;
                    calculateQtyToTransactAndProjectedWeightInUnit();
                    OnPropertyChanged();
                }
            }
        }

        /// <summary>
        /// The weight of the waste currently in the Storage Unit (if Storage Unit is specified).
        /// </summary>
        decimal? _CurrentWeightInUnit;
        /// <summary>
        /// Null means there is no unit or its contents could not be measured. Zero means the unit
        /// is empty. The projection treats these differently: null falls back to zero projections,
        /// while zero lets the entered amount stand alone.
        /// </summary>
        public decimal? CurrentWeightInUnit
        {
            get
            {
                return _CurrentWeightInUnit;
            }
            set
            {
                decimal? tmp = _CurrentWeightInUnit;
                if (tmp != value)
                {
                    _CurrentWeightInUnit = value;
                    // don't raise an event .... just internal inplamentation.
                    // NOTE: ProjectedNewWeightInUnit_Text is a dependacy.
                }
            }
        }
        /// <summary>
        /// Empty with no unit. An error text takes priority over any number. Otherwise the weight
        /// is rounded to two places and suffixed with " %" for unquantified waste or the lower-case
        /// UOM. For example, 40 with UOM "KG" gives "40.00 kg".
        /// </summary>
        public string CurrentWeightInUnit_Text
        {
            get
            {
                string curWeightUOM = "";

                if (newWaste.storageUnitObject == null)
                {
                    return "";
                }
                if (_ErrorCalculatingCurrentWeightInUnit.Length > 0)
                {
                    return _ErrorCalculatingCurrentWeightInUnit;
                }
                if (CurrentWeightInUnit == null || CurrentWeightInUnit == null)
                {
                    return "";
                }

                if (UOM == null)
                {
                    curWeightUOM = Math.Round(CurrentWeightInUnit.Value, 2, MidpointRounding.AwayFromZero).ToString("N").Trim();
                }
                else
                {
                    if (IsCreatingUnquantifiedWaste())
                    {
                        curWeightUOM = Math.Round(CurrentWeightInUnit.Value, 2, MidpointRounding.AwayFromZero).ToString("N").Trim() + " %";
                    }
                    else
                    {
                        curWeightUOM = Math.Round(CurrentWeightInUnit.Value, 2, MidpointRounding.AwayFromZero).ToString("N").Trim() + " " + UOM.HZ_UOM.ToLower();
                    }
                }
                return curWeightUOM;
            }
        }

        /// <summary>
        /// The four projections cover the chosen UOM and the tare UOM, each with and without the
        /// tare subtracted. They are written only by
        /// calculateQtyToTransactAndProjectedWeightInUnit, which raises the text and colour events
        /// once all are set.
        /// </summary>
        decimal? _ProjectedNewWeightInUnitInCreateWasteUOM;
        public decimal? ProjectedNewWeightInUnitInCreateWasteUOM
        {
            get
            {
                return _ProjectedNewWeightInUnitInCreateWasteUOM;
            }
            set
            {
                decimal? tmp = _ProjectedNewWeightInUnitInCreateWasteUOM;
                if (tmp != value)
                {
                    _ProjectedNewWeightInUnitInCreateWasteUOM = value;
                    // don't raise an event .... just internal inplamentation.
                    // NOTE: ProjectedNewWeightInUnit_Text is a dependacy.
                }
            }
        }

        decimal? _ProjectedNewWeightInUnitInTareUOM;
        public decimal? ProjectedNewWeightInUnitInTareUOM
        {
            get
            {
                return _ProjectedNewWeightInUnitInTareUOM;
            }
            set
            {
                decimal? tmp = _ProjectedNewWeightInUnitInTareUOM;
                if (tmp != value)
                {
                    _ProjectedNewWeightInUnitInTareUOM = value;
                    // don't raise an event .... just internal inplamentation.
                    // NOTE: ProjectedNewWeightInUnit_Text is a dependacy.
                }
            }
        }

        decimal? _ProjectedNewWeightInUnitLessTareInCreateWasteUOM;
        public decimal? ProjectedNewWeightInUnitLessTareInCreateWasteUOM
        {
            get
            {
                return _ProjectedNewWeightInUnitLessTareInCreateWasteUOM;
            }
            set
            {
                decimal? tmp = _ProjectedNewWeightInUnitLessTareInCreateWasteUOM;
                if (tmp != value)
                {
                    _ProjectedNewWeightInUnitLessTareInCreateWasteUOM = value;
                    // don't raise an event .... just internal inplamentation.
                    // NOTE: ProjectedNewWeightInUnit_Text is a dependacy.
                }
            }
        }

        decimal? _ProjectedNewWeightInUnitLessTareInTareUOM;
        public decimal? ProjectedNewWeightInUnitLessTareInTareUOM
        {
            get
            {
                return _ProjectedNewWeightInUnitLessTareInTareUOM;
            }
            set
            {
                decimal? tmp = _ProjectedNewWeightInUnitLessTareInTareUOM;
                if (tmp != value)
                {
                    _ProjectedNewWeightInUnitLessTareInTareUOM = value;
                    // don't raise an event .... just internal inplamentation.
                    // NOTE: ProjectedNewWeightInUnit_Text is a dependacy.
                }
            }
        }

        /// <summary>
        /// Shows the error text first, then the projection in the chosen UOM. The tare-UOM figure
        /// in brackets appears only when it was set, and the calculation leaves it null when the
        /// two UOMs are the same, so one figure is not printed twice.
        /// </summary>
        public string ProjectedNewWeightInUnit_Text
        {
            get
            {
                string projNewWeightInUnitUom = "";

                if (_ErrorCalculatingCurrentWeightInUnit.Length > 0)
                {
                    return _ErrorCalculatingCurrentWeightInUnit;
                }
                if (ProjectedNewWeightInUnitInCreateWasteUOM == null || ProjectedNewWeightInUnitInCreateWasteUOM == null)
                {
                    return "";
                }

                if (UOM == null)
                {
                    projNewWeightInUnitUom = Math.Round(ProjectedNewWeightInUnitInCreateWasteUOM.Value, 2, MidpointRounding.AwayFromZero).ToString("N").Trim();
                }
                else
                {
                    if (IsCreatingUnquantifiedWaste())
                    {
                        projNewWeightInUnitUom = Math.Round(ProjectedNewWeightInUnitInCreateWasteUOM.Value, 2, MidpointRounding.AwayFromZero).ToString("N").Trim() + " %";
                    }
                    else
                    {
                        if (ProjectedNewWeightInUnitInTareUOM != null)
                        {
                            projNewWeightInUnitUom = Math.Round(ProjectedNewWeightInUnitInCreateWasteUOM.Value, 2, MidpointRounding.AwayFromZero).ToString("N").Trim() + " " + UOM.HZ_UOM.ToLower() + "  (" + Math.Round(ProjectedNewWeightInUnitInTareUOM.Value, 2, MidpointRounding.AwayFromZero).ToString("N").Trim() + " " + TareUOMOfUnitOrUnitType.ToLower() + ")";
                        }
                        else
                        {
                            projNewWeightInUnitUom = Math.Round(ProjectedNewWeightInUnitInCreateWasteUOM.Value, 2, MidpointRounding.AwayFromZero).ToString("N").Trim() + " " + UOM.HZ_UOM.ToLower();
                        }
                    }
                }
                return projNewWeightInUnitUom;
            }
        }

        /// <summary>
        /// Stays empty unless the include-tare path filled the projection. That path requires a
        /// chosen UOM, so UOM.HZ_UOM is available whenever a value is present.
        /// </summary>
        public string ProjectedNewWeightInUnitLessTare_Text
        {
            get
            {
                string projNewWeightInUnitUom = "";

                if (ProjectedNewWeightInUnitLessTareInCreateWasteUOM == null || ProjectedNewWeightInUnitLessTareInCreateWasteUOM == null)
                {
                    return "";
                }

                if (ProjectedNewWeightInUnitLessTareInTareUOM != null)
                {
                    projNewWeightInUnitUom = Math.Round(ProjectedNewWeightInUnitLessTareInCreateWasteUOM.Value, 2, MidpointRounding.AwayFromZero).ToString("N").Trim() + " " + UOM.HZ_UOM.ToLower() + "  (" + Math.Round(ProjectedNewWeightInUnitLessTareInTareUOM.Value, 2, MidpointRounding.AwayFromZero).ToString("N").Trim() + " " + TareUOMOfUnitOrUnitType.ToLower() + ")";
                }
                else
                {
                    projNewWeightInUnitUom = Math.Round(ProjectedNewWeightInUnitLessTareInCreateWasteUOM.Value, 2, MidpointRounding.AwayFromZero).ToString("N").Trim() + " " + UOM.HZ_UOM.ToLower();
                }
                return projNewWeightInUnitUom;
            }
        }

        /// <summary>
        /// Black is normal and red flags a problem. A negative projection is red. A projection no
        /// higher than what the unit already holds is red, since nothing would be added. A
        /// projection above the load limit (for unquantified waste) or above the capacity in the
        /// chosen UOM (for quantified waste) is red. For example, a unit holding 40 and projected
        /// at 40 is red, and a projection of 210 against a capacity of 200 is red.
        /// </summary>
        public string ProjectedNewWeightInUnit_Color
        {
            get
            {
                if (ProjectedNewWeightInUnitInCreateWasteUOM == null)
                {
                    return "#000000";
                }
                if (ProjectedNewWeightInUnitInCreateWasteUOM < 0)
                {
                    return "#FF0000";
                }
                if (IsCreatingUnquantifiedWaste())
                {
                    if (CurrentWeightInUnit == null)
                    {
                        if (UnitOrUnitTypeHasPercentageLoadLimit == true && ProjectedNewWeightInUnitInCreateWasteUOM != null && PercentageLoadLimit != null && ProjectedNewWeightInUnitInCreateWasteUOM.Value > PercentageLoadLimit.Value)
                        {
                            return "#FF0000";
                        }
                        else
                        {
                            return "#000000";
                        }
                    }
                    else
                    {
                        if (ProjectedNewWeightInUnitInCreateWasteUOM <= CurrentWeightInUnit && ProjectedNewWeightInUnitInCreateWasteUOM != null && CurrentWeightInUnit != null)
                        {
                            return "#FF0000";
                        }
                        else
                        {
                            if (UnitOrUnitTypeHasPercentageLoadLimit == true && ProjectedNewWeightInUnitInCreateWasteUOM != null && PercentageLoadLimit != null && ProjectedNewWeightInUnitInCreateWasteUOM.Value > PercentageLoadLimit.Value)
                            {
                                return "#FF0000";
                            }
                            else
                            {
                                return "#000000";
                            }
                        }
                    }
                }
                else // waste is quantified.
                {
                    if (CurrentWeightInUnit == null)
                    {
                        if (UnitOrUnitTypeHasMaxCapacity == true && ProjectedNewWeightInUnitInCreateWasteUOM != null && MaxCapacityInCreateWasteUOM != null && ProjectedNewWeightInUnitInCreateWasteUOM.Value > MaxCapacityInCreateWasteUOM.Value)
                        {
                            return "#FF0000";
                        }
                        else
                            return "#000000";
                    }
                    else
                    {
                        if (ProjectedNewWeightInUnitInCreateWasteUOM <= CurrentWeightInUnit && ProjectedNewWeightInUnitInCreateWasteUOM != null && CurrentWeightInUnit != null)
                        {
                            return "#FF0000";
                        }
                        else
                        {
                            if (UnitOrUnitTypeHasMaxCapacity == true && ProjectedNewWeightInUnitInCreateWasteUOM != null && MaxCapacityInCreateWasteUOM != null && ProjectedNewWeightInUnitInCreateWasteUOM.Value > MaxCapacityInCreateWasteUOM.Value)
                            {
                                return "#FF0000";
                            }
                            else
                            {
                                return "#000000";
                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Applies the same colour rules to the projection net of tare, checking capacity only,
        /// because this projection exists only for quantified exact weights.
        /// </summary>
        public string ProjectedNewWeightInUnitLessTare_Color
        {
            get
            {
                if (ProjectedNewWeightInUnitLessTareInCreateWasteUOM == null)
                {
                    return "#000000";
                }
                if (ProjectedNewWeightInUnitLessTareInCreateWasteUOM < 0)
                {
                    return "#FF0000";
                }
                else if (CurrentWeightInUnit == null)
                {
                    if (UnitOrUnitTypeHasMaxCapacity == true && ProjectedNewWeightInUnitLessTareInCreateWasteUOM != null && MaxCapacityInCreateWasteUOM != null && ProjectedNewWeightInUnitLessTareInCreateWasteUOM.Value > MaxCapacityInCreateWasteUOM.Value)
                    {
                        return "#FF0000";
                    }
                    else
                        return "#000000";
                }
                else
                {
                    if (ProjectedNewWeightInUnitLessTareInCreateWasteUOM <= CurrentWeightInUnit && ProjectedNewWeightInUnitLessTareInCreateWasteUOM != null && CurrentWeightInUnit != null)
                    {
                        return "#FF0000";
                    }
                    else
                    {
                        if (UnitOrUnitTypeHasMaxCapacity == true && ProjectedNewWeightInUnitLessTareInCreateWasteUOM != null && MaxCapacityInCreateWasteUOM != null && ProjectedNewWeightInUnitLessTareInCreateWasteUOM.Value > MaxCapacityInCreateWasteUOM.Value)
                        {
                            return "#FF0000";
                        }
                        else
                        {
                            return "#000000";
                        }
                    }
                }
            }
        }






        /// <summary>
        /// When true for an exact weight with a known tare and a chosen UOM, the entered figure is
        /// treated as gross, and the tare is subtracted from the quantity to create and from the
        /// projection.
        /// </summary>
        public bool IncTare
        {
            get
            {
                return newWaste.IncTare;
            }

            set
            {
                if (newWaste.IncTare != value)
                {
                    newWaste.IncTare = value;
                    OnPropertyChanged();
                    calculateQtyToTransactAndProjectedWeightInUnit();
                }
            }
        }

        public HZT_LabSmall_Containers ContainerType
        {
            get
            {
                return newWaste.containerType;
            }

            set
            {
                if (newWaste.containerType != value)
                {
                    newWaste.containerType = value;
                    OnPropertyChanged();
                }
            }
        }

        /// <summary>
        /// Returns the value unchanged when the UOM strings are identical, including their case.
        /// Otherwise cUOM.Convert writes the result through ref. Because ret_valValue starts as the
        /// input, an assignment-free call returns the input unchanged.
        /// </summary>
        public decimal ConvertUom(string FromUom, string ToUom, decimal value)
        {

            decimal ret_valValue = value;
            if (FromUom != ToUom)
            {
                cUOM.Convert(value, FromUom, ToUom, ref ret_valValue);
            }

            return ret_valValue;
        }

        /// <summary>
        /// Clears any earlier error, then measures what the selected unit holds according to its
        /// quantified status, leaving either a number or an error text. It then notifies the
        /// current-weight text and recomputes the quantity and projections, so callers need only
        /// this one call after changing the unit, status or UOM.
        /// </summary>
        void calculateCurrentWeightInUnit() // used for weighing and % form
        {
            _ErrorCalculatingCurrentWeightInUnit = "";
            if (newWaste.storageUnitObject == null)
            {
                CurrentWeightInUnit = null;
            }
            else
            {

                switch (QuantifiedStatusOfWasteInUnit)
                {
                    // A mix of quantified and unquantified waste cannot be summed in one unit of
                    // measure, so it is reported as an error.
                    case eUnitWasteQuantifiedStatus.ContainsBothQuantifiedAndUnquantified:
                        _ErrorCalculatingCurrentWeightInUnit = "BOTH QUANTIFIED & UNQUANTIFIED";
                        CurrentWeightInUnit = null;
                        break;

                    case eUnitWasteQuantifiedStatus.Quantified:
                        {
                            // With no UOM chosen, the raw HZ_Qty of the loaded tracked items is
                            // summed without conversion. With a UOM, cUnit first confirms that
                            // every item converts into it and only then sums in that UOM. Each
                            // failure leaves its own error text.
                            if (UOM == null)
                            {
                                var trackingids = TrackingIDs.Where(t => t.HZ_Unit.ToUpper().Trim() == newWaste.storageUnitObject.HZ_Unit.ToUpper());
                                CurrentWeightInUnit = trackingids.Sum(t => t.HZ_Qty);
                            }
                            else
                            {
                                retval = cUnit.AllWasteInUnitCanBeConvertedIntoSpecifiedUOM(newWaste.storageUnitObject.HZ_Unit, UOM.HZ_UOM);
                                if (retval.Type == eRetval.Valid)
                                {
                                    decimal tmpSumOfWasteInUnitInSpecifiedUOM = 0;
                                    retval = cUnit.SumTheWasteInUnitInSpecifiedUOM(newWaste.storageUnitObject.HZ_Unit, UOM.HZ_UOM, ref tmpSumOfWasteInUnitInSpecifiedUOM);
                                    if (retval.Type == eRetval.Valid)
                                    {
                                        CurrentWeightInUnit = tmpSumOfWasteInUnitInSpecifiedUOM;
                                    }
                                    else
                                    {
                                        _ErrorCalculatingCurrentWeightInUnit = "CANNOT SUM CURRENT WEIGHT";
                                        CurrentWeightInUnit = null;
                                    }
                                }
                                else
                                {
                                    _ErrorCalculatingCurrentWeightInUnit = "CANNOT CONVERT CURRENT WEIGHT";
                                    CurrentWeightInUnit = null;
                                }
                            }
                            break;
                        }
                    case eUnitWasteQuantifiedStatus.ContainsNoTrackedItem:
                        // An empty unit counts as zero, not null, so the projection can add the
                        // new waste to it.
                        CurrentWeightInUnit = 0;
                        break;

                    case eUnitWasteQuantifiedStatus.Error:
                        _ErrorCalculatingCurrentWeightInUnit = "ERROR DETERMINING QUANTIFIED STATUS";
                        CurrentWeightInUnit = null;
                        break;


                    case eUnitWasteQuantifiedStatus.UnQuantified:
                        {
                            // A unit holding unquantified waste can only take unquantified waste.
                            // Quantified entry is reported as an error. Percentage entry is
                            // measured by cUnit's sum of the unquantified fill.
                            if (IsCreatingUnquantifiedWaste() == false)
                            {
                                _ErrorCalculatingCurrentWeightInUnit = "UNIT IS UNQUANTIFIED";
                                CurrentWeightInUnit = null;
                                break;
                            }
                            else
                            {
                                decimal tmpSumOfWasteInUnitInSpecifiedUOM = 0;
                                retval = cUnit.SumUnquantified(newWaste.storageUnitObject.HZ_Unit, ref tmpSumOfWasteInUnitInSpecifiedUOM);
                                if (retval.Type == eRetval.Valid)
                                {
                                    CurrentWeightInUnit = tmpSumOfWasteInUnitInSpecifiedUOM;
                                }
                                else
                                {
                                    _ErrorCalculatingCurrentWeightInUnit = "CANNOT SUM CURRENT UNQUANTIFIED";
                                    CurrentWeightInUnit = null;
                                }
                                break;
                            }
                        }

                    default:
                        _ErrorCalculatingCurrentWeightInUnit = "UNKNOWN QUANTIFIED STATUS";
                        CurrentWeightInUnit = null;
                        break;

                }

            }
            OnPropertyChanged("CurrentWeightInUnit_Text");
            calculateQtyToTransactAndProjectedWeightInUnit();
        }
        /// <summary>
        /// Derives the quantity to create and the projected weight in the unit from the mode
        /// indexes, the entered figures, the current weight, capacity and tare. It then writes all
        /// four projections and QtyToTransact and raises the text and colour events. Working values
        /// are kept in locals, and the properties are assigned at the end of each branch.
        /// </summary>
        void calculateQtyToTransactAndProjectedWeightInUnit()
        {
            decimal _QtyToTransact = 0;
            decimal _ProjectedNewWeightInUnitInCreateWasteUOM = 0;

            decimal? _ProjectedNewWeightInUnitInTareUOM = null;

            if (IsCreatingUnquantifiedWaste())
            {
                // ***** UNIT NOT USED ***** (but it could be)******
                if (newWaste.storageUnitObject == null)
                {
                    // Unquantified waste is all percentages, with no tare or capacity involved.
                    // With no unit, the entered figure is both the amount created and the
                    // projection.
                    if (TotalWeightOrAdditional_Index == 0)
                    {
                        _QtyToTransact = WasteQtyAdditional;
                        _ProjectedNewWeightInUnitInCreateWasteUOM = WasteQtyAdditional;
                    }
                    else
                    {
                        _QtyToTransact = WasteQtyTotal;
                        _ProjectedNewWeightInUnitInCreateWasteUOM = WasteQtyTotal;
                    }
                }
                else // just add it on ... no checks made.
                {
                    // For an existing unit, additional mode adds to the current fill and total
                    // mode creates the difference. For example, a unit at 30% with additional 20
                    // gives 20 created and a projection of 50, while total 70 gives 40 created and
                    // a projection of 70. If the current fill is unknown, both results fall back
                    // to zero.
                    if (string.IsNullOrWhiteSpace(_ErrorCalculatingCurrentWeightInUnit) == true && CurrentWeightInUnit != null && CurrentWeightInUnit != null)
                    {
                        if (TotalWeightOrAdditional_Index == 0)
                        {
                            _QtyToTransact = WasteQtyAdditional;
                            _ProjectedNewWeightInUnitInCreateWasteUOM = CurrentWeightInUnit.Value + WasteQtyAdditional;
                        }
                        else
                        {
                            _QtyToTransact = WasteQtyTotal - CurrentWeightInUnit.Value;
                            _ProjectedNewWeightInUnitInCreateWasteUOM = WasteQtyTotal;
                        }
                    }
                    else
                    {
                        _QtyToTransact = 0;
                        _ProjectedNewWeightInUnitInCreateWasteUOM = 0;
                    }
                }

                QtyToTransact = _QtyToTransact;
                ProjectedNewWeightInUnitInCreateWasteUOM = _ProjectedNewWeightInUnitInCreateWasteUOM;
                ProjectedNewWeightInUnitInTareUOM = null;
                ProjectedNewWeightInUnitLessTareInCreateWasteUOM = null;
                ProjectedNewWeightInUnitLessTareInTareUOM = null;
            }
            else
            {
                // ***** UNIT NOT USED ***** (but it could be)******
                if (newWaste.storageUnitObject == null)
                {
                    // A new unit with an exact weight starts empty, so the entered figure,
                    // additional or total, is both the amount created and the projection.
                    if (ExactWeightOrEstimate_Index == 0) // exact? (true = yes)
                    {
                        if (TotalWeightOrAdditional_Index == 0) // Additional Weight? (true = Additional Weight)
                        {
                            _QtyToTransact = WasteQtyAdditional;
                            _ProjectedNewWeightInUnitInCreateWasteUOM = WasteQtyAdditional;
                        }
                        else // total weight? (true = total weight not additional)
                        {
                            _QtyToTransact = WasteQtyTotal;
                            _ProjectedNewWeightInUnitInCreateWasteUOM = WasteQtyTotal;
                        }
                    }
                    else // calc weight from % ?  (true = yes)
                    {
                        // A new unit with an estimate treats the entered figure as a percentage of
                        // capacity. For example, a capacity of 200 with the chosen UOM equal to
                        // the tare UOM and 25 entered gives 50 created and a projection of 50.
                        // Without a capacity, both stay zero.
                        decimal pctToUse = 0;
                        if (TotalWeightOrAdditional_Index == 0) // Additional Weight? (true = Additional Weight)
                        {
                            pctToUse = WasteQtyAdditional;
                        }
                        else // total weight? (true = total weight not additional)
                        {
                            pctToUse = WasteQtyTotal;
                        }
                        if (UnitOrUnitTypeHasMaxCapacity == true)
                        {
                            // DetermineIfUnitOrUnitTypeHasMaxCapacity sets the flag true only
                            // together with a positive capacity, so .Value holds a number here.
                            decimal? tmpMaximumCapacityInTareUOM = (MaxCapacityInTareUOM.Value / 100) * pctToUse;
                            decimal? tmpMaximumCapacityInCreateWasteUOM = null;
                            if (CreateWasteUOMisTareUOM())
                            {
                                tmpMaximumCapacityInCreateWasteUOM = tmpMaximumCapacityInTareUOM;
                            }
                            else if (MaxCapacityInCreateWasteUOM != null)
                            {
                                // When the UOMs differ, the percentage is taken from the capacity
                                // already converted into the chosen UOM. If no conversion exists,
                                // the results stay zero.
                                tmpMaximumCapacityInCreateWasteUOM = MaxCapacityInCreateWasteUOM.Value / 100 * pctToUse;
                            }
                            if (tmpMaximumCapacityInCreateWasteUOM != null && tmpMaximumCapacityInCreateWasteUOM != null)
                            {
                                _QtyToTransact = tmpMaximumCapacityInCreateWasteUOM.Value;
                                _ProjectedNewWeightInUnitInCreateWasteUOM = tmpMaximumCapacityInCreateWasteUOM.Value;

                            }
                            else
                            {
                                // no point returning unless zero... just set proj weight below.
                            }
                        }
                        else
                        {
                            // no point returning unless zero... just set proj weight below.
                        }
                    }
                }
                else // unit is being used. calc weight (based on the UOM)
                {
                    if (ExactWeightOrEstimate_Index == 0) // exact? (true = yes)
                    {
                        // An existing unit with an exact weight needs a known current weight. For
                        // example, a unit holding 40 with additional 25 gives 25 created and a
                        // projection of 65, while total 100 gives 60 created and a projection of
                        // 100. Otherwise both fall back to zero.
                        if (string.IsNullOrWhiteSpace(_ErrorCalculatingCurrentWeightInUnit) == true
                                && CurrentWeightInUnit != null && CurrentWeightInUnit != null)
                        {
                            if (TotalWeightOrAdditional_Index == 0) // Additional Weight? (true = Additional Weight)
                            {
                                _QtyToTransact = WasteQtyAdditional;
                                _ProjectedNewWeightInUnitInCreateWasteUOM = CurrentWeightInUnit.Value + WasteQtyAdditional;
                            }
                            else // total weight? (true = total weight not additional)
                            {
                                _QtyToTransact = WasteQtyTotal - CurrentWeightInUnit.Value;
                                _ProjectedNewWeightInUnitInCreateWasteUOM = WasteQtyTotal;
                            }
                        }
                        else
                        {
                            _QtyToTransact = 0;
                            _ProjectedNewWeightInUnitInCreateWasteUOM = 0;
                        }
                    }
                    else // calc weight from % ?  (true = yes)
                    {
                        // An existing unit with an estimate converts the percentage to a weight
                        // first. For example, with capacity 200 and 60 entered in total mode, the
                        // target is 120, so a unit holding 40 creates 80 and is projected at 120.
                        // In additional mode, 60 entered adds 120 to the 40 held, projecting 160.
                        if (string.IsNullOrWhiteSpace(_ErrorCalculatingCurrentWeightInUnit) == true
                                && CurrentWeightInUnit != null && CurrentWeightInUnit != null)
                        {
                            decimal pctToUse = 0;
                            if (TotalWeightOrAdditional_Index == 0) // Additional Weight? (true = Additional Weight)
                            {
                                pctToUse = WasteQtyAdditional;
                            }
                            else // total weight? (true = total weight not additional)
                            {
                                pctToUse = WasteQtyTotal;
                            }
                            if (UnitOrUnitTypeHasMaxCapacity == true)
                            {
                                decimal? tmpMaximumCapacityInTareUOM = MaxCapacityInTareUOM.Value / 100 * pctToUse;
                                decimal? tmpMaximumCapacityInCreateWasteUOM = null;
                                if (CreateWasteUOMisTareUOM())
                                {
                                    tmpMaximumCapacityInCreateWasteUOM = tmpMaximumCapacityInTareUOM;
                                }
                                else if (MaxCapacityInCreateWasteUOM != null)
                                {
                                    tmpMaximumCapacityInCreateWasteUOM = MaxCapacityInCreateWasteUOM.Value / 100 * pctToUse;
                                }
                                if (tmpMaximumCapacityInCreateWasteUOM != null && tmpMaximumCapacityInCreateWasteUOM != null)
                                {
                                    if (TotalWeightOrAdditional_Index == 0) // Additional Weight? (true = Additional Weight)
                                    {
                                        _QtyToTransact = tmpMaximumCapacityInCreateWasteUOM.Value;
                                        _ProjectedNewWeightInUnitInCreateWasteUOM = CurrentWeightInUnit.Value + tmpMaximumCapacityInCreateWasteUOM.Value;
                                    }
                                    else // total weight? (true = total weight not additional)
                                    {
                                        _QtyToTransact = tmpMaximumCapacityInCreateWasteUOM.Value - CurrentWeightInUnit.Value;
                                        _ProjectedNewWeightInUnitInCreateWasteUOM = tmpMaximumCapacityInCreateWasteUOM.Value;
                                    }
                                }
                            }
                            else
                            {
                                // no point returning unless zero... just set proj weight below.
                            }
                        }
                    }
                }
                // ok, Get the projected new weight in tare uom (if possible)
                if ((UnitOrUnitTypeHasTareWeight == true) || (UnitOrUnitTypeHasMaxCapacity == true))
                {
                    // When a tare or capacity is known, the projection is also expressed in the
                    // tare UOM: copied when the UOMs match, converted when a UOM is chosen, and
                    // copied unchanged when no UOM is chosen. Without either, it stays null.
                    if (CreateWasteUOMisTareUOM())
                    {
                        _ProjectedNewWeightInUnitInTareUOM = _ProjectedNewWeightInUnitInCreateWasteUOM;
                    }
                    else
                    {
                        if (UOM != null)
                        {
                            _ProjectedNewWeightInUnitInTareUOM = ConvertUom(UOM.HZ_UOM, TareUOMOfUnitOrUnitType, _ProjectedNewWeightInUnitInCreateWasteUOM);
                        }
                        else
                        {
                            _ProjectedNewWeightInUnitInTareUOM = _ProjectedNewWeightInUnitInCreateWasteUOM;
                        }
                    }
                }

                // now we can do the include tare ////  WasteQtyAdditional            
                if (IncTare == true && UnitOrUnitTypeHasTareWeight == true && UOM != null && ExactWeightOrEstimate_Index == 0)
                {
                    // we only allow you to calculate the tare IF you have specified an exact weight.
                    decimal tmpQtyToCreate_inTareUOM = 0;
                    // Tare is subtracted in the tare UOM. For example, with a 5 kg tare, UOM kg, a
                    // unit holding 40 and 65 entered as additional, the quantity becomes 65 - 5 =
                    // 60 and the projection net of tare becomes 105 - 5 = 100, while the gross
                    // projection stays 105.
                    decimal tmpQtyToCreate_inTareUOMLessIncTare = 0;
                    decimal ProjNewWeightInUnit_inTareUOMLessIncTare = 0;

                    decimal tmpQtyToCreate_inTareUOMLessIncTare_inCreateWasteUom = 0;
                    decimal ProjNewWeightInUnit_inTareUOMLessIncTare_inCreateWasteUom = 0;
                    if (CreateWasteUOMisTareUOM())
                    {
                        tmpQtyToCreate_inTareUOM = _QtyToTransact;
                    }
                    else
                    {
                        tmpQtyToCreate_inTareUOM = ConvertUom(UOM.HZ_UOM, TareUOMOfUnitOrUnitType, _QtyToTransact);
                    }
                    tmpQtyToCreate_inTareUOMLessIncTare = tmpQtyToCreate_inTareUOM - TareWeightOfUnitOrUnitType.Value;
                    // The tare flag is true on this path, so the tare-UOM block above has set
                    // _ProjectedNewWeightInUnitInTareUOM and .Value holds a number.
                    ProjNewWeightInUnit_inTareUOMLessIncTare = _ProjectedNewWeightInUnitInTareUOM.Value - TareWeightOfUnitOrUnitType.Value;

                    if (CreateWasteUOMisTareUOM())
                    {
                        QtyToTransact = tmpQtyToCreate_inTareUOMLessIncTare;

                        // When the UOMs match, the tare-UOM projections are nulled so the texts do
                        // not repeat the same figure in brackets.
                        ProjectedNewWeightInUnitInCreateWasteUOM = _ProjectedNewWeightInUnitInCreateWasteUOM;
                        ProjectedNewWeightInUnitInTareUOM = null;

                        ProjectedNewWeightInUnitLessTareInCreateWasteUOM = ProjNewWeightInUnit_inTareUOMLessIncTare;
                        ProjectedNewWeightInUnitLessTareInTareUOM = null;
                    }
                    else
                    {

                        // When the UOMs differ, the net figures worked out in the tare UOM are
                        // converted back into the chosen UOM, and both versions are kept for the
                        // bracketed display.
                        tmpQtyToCreate_inTareUOMLessIncTare_inCreateWasteUom = ConvertUom(TareUOMOfUnitOrUnitType, UOM.HZ_UOM, tmpQtyToCreate_inTareUOMLessIncTare);
                        ProjNewWeightInUnit_inTareUOMLessIncTare_inCreateWasteUom = ConvertUom(TareUOMOfUnitOrUnitType, UOM.HZ_UOM, ProjNewWeightInUnit_inTareUOMLessIncTare);

                        QtyToTransact = tmpQtyToCreate_inTareUOMLessIncTare_inCreateWasteUom;

                        ProjectedNewWeightInUnitInCreateWasteUOM = _ProjectedNewWeightInUnitInCreateWasteUOM;
                        ProjectedNewWeightInUnitInTareUOM = _ProjectedNewWeightInUnitInTareUOM;

                        ProjectedNewWeightInUnitLessTareInCreateWasteUOM = ProjNewWeightInUnit_inTareUOMLessIncTare_inCreateWasteUom;
                        ProjectedNewWeightInUnitLessTareInTareUOM = ProjNewWeightInUnit_inTareUOMLessIncTare;
                    }
                }
                else if (ExactWeightOrEstimate_Index == 1)
                {
                    // Estimates never subtract tare, so the net projections are cleared. The
                    // tare-UOM projection is kept only when it differs in unit from the chosen
                    // UOM.
                    QtyToTransact = _QtyToTransact;
                    ProjectedNewWeightInUnitInCreateWasteUOM = _ProjectedNewWeightInUnitInCreateWasteUOM;

                    ProjectedNewWeightInUnitLessTareInCreateWasteUOM = null;
                    ProjectedNewWeightInUnitLessTareInTareUOM = null;
                    if (CreateWasteUOMisTareUOM())
                    {
                        ProjectedNewWeightInUnitInTareUOM = null;
                    }
                    else
                    {
                        ProjectedNewWeightInUnitInTareUOM = _ProjectedNewWeightInUnitInTareUOM;
                    }
                }
                else
                {
                    // An exact weight without the tare adjustment shows only the projection in the
                    // chosen UOM.
                    QtyToTransact = _QtyToTransact;
                    ProjectedNewWeightInUnitInCreateWasteUOM = _ProjectedNewWeightInUnitInCreateWasteUOM;
                    ProjectedNewWeightInUnitInTareUOM = null;

                    ProjectedNewWeightInUnitLessTareInCreateWasteUOM = null;
                    ProjectedNewWeightInUnitLessTareInTareUOM = null;
                }

            }

            // Raised after both branches, once every projection has been assigned. The setters of
            // the projection properties raise nothing themselves.
            OnPropertyChanged("ProjectedNewWeightInUnit_Text");
            OnPropertyChanged("ProjectedNewWeightInUnit_Color");
            OnPropertyChanged("ProjectedNewWeightInUnitLessTare_Text");
            OnPropertyChanged("ProjectedNewWeightInUnitLessTare_Color");
        }

        /// <summary>
        /// Copies each applet parameter into newWaste. Names are trimmed and matched
        /// case-sensitively, names that match no case are ignored, and a name that appears twice is
        /// decided by its last occurrence.
        /// </summary>
        void SetParams(List<HZP_MobileMenusAppletDetails> appParams)
        {
            foreach (HZP_MobileMenusAppletDetails p in appParams)
            {
                switch (p.HZ_ParamName.Trim())
                {
                    case "AUTOSTORAGEUNIT":
                        {
                            // Flags become true only for the exact trimmed text "YES". For
                            // example, "yes" or "Y" sets false. The other yes/no parameters follow
                            // the same rule.
                            if (p.HZ_ParamValue.Trim() == "YES")
                                newWaste.gbParamFLAGAutoCreateStorageUnit = true;
                            else
                                newWaste.gbParamFLAGAutoCreateStorageUnit = false;
                            break;
                        }

                    case "HIDESCALESBUTTON":
                        {
                            if (p.HZ_ParamValue.Trim() == "YES")
                                newWaste.gbParamFLAGHideScales = true;
                            else
                                newWaste.gbParamFLAGHideScales = false;
                            break;
                        }

                    case "LABELFORMAT":
                        {
                            newWaste.gsParamLabelFormatName = p.HZ_ParamValue.Trim();
                            break;
                        }

                    case "LABELTYPE":
                        {
                            newWaste.gsParamFLAGInternalExternalLabel = p.HZ_ParamValue.Trim();
                            break;
                        }

                    case "LABSMALL":
                        {
                            if (p.HZ_ParamValue.Trim() == "YES")
                                newWaste.gbParamIsLabSmall = true;
                            else
                                newWaste.gbParamIsLabSmall = false;
                            break;
                        }

                    case "LOTNUM":
                        {
                            newWaste.gsLotNo = p.HZ_ParamValue.Trim();
                            break;
                        }

                    case "MANUORDER":
                        {
                            newWaste.gsManuOrderNo = p.HZ_ParamValue.Trim();
                            break;
                        }

                    case "NUMOFLABELS":
                        {
                            // A value that does not parse as a short leaves 0. For example, "2"
                            // gives 2, while "two" or "70000", which is out of range for short,
                            // gives 0.
                            short tryParse = 0;
                            short.TryParse(p.HZ_ParamValue.Trim(), out tryParse);
                            newWaste.giParamNumOfUnitLabels = tryParse;
                            break;
                        }

                    case "PRINTER":
                        {
                            newWaste.gsPrinterToUse = p.HZ_ParamValue.Trim();
                            break;
                        }

                    case "PRINTERMAYNOTCHANGE":
                        {
                            if (p.HZ_ParamValue.Trim() == "YES")
                                newWaste.gbPrintMayNotChange = true;
                            else
                                newWaste.gbPrintMayNotChange = false;
                            break;
                        }

                    case "PRODUCTCODE":
                        {
                            newWaste.gsProductCode = p.HZ_ParamValue.Trim();
                            break;
                        }

                    case "PROJECTREF":
                        {
                            newWaste.gsProjectRef = p.HZ_ParamValue.Trim();
                            break;
                        }

                    case "PROMPTLOT":
                        {
                            if (p.HZ_ParamValue.Trim() == "YES")
                                newWaste.gbPromtLot = true;
                            else
                                newWaste.gbPromtLot = false;
                            break;
                        }

                    case "PROMPTMANUORDER":
                        {
                            if (p.HZ_ParamValue.Trim() == "YES")
                                newWaste.gbPromtManuOrder = true;
                            else
                                newWaste.gbPromtManuOrder = false;
                            break;
                        }

                    case "PROMPTPROJECTREF":
                        {
                            if (p.HZ_ParamValue.Trim() == "YES")
                                newWaste.gbPromtProjRef = true;
                            else
                                newWaste.gbPromtProjRef = false;
                            break;
                        }

                    case "PROMPTSAMPLEREF":
                        {
                            if (p.HZ_ParamValue.Trim() == "YES")
                                newWaste.gbPromtSampRef = true;
                            else
                                newWaste.gbPromtSampRef = false;
                            break;
                        }

                    case "PROMPTWASTECODE":
                        {
                            newWaste.gbPromtWasteCode = true; // no matter what you select we will always prompt for waste code. Otherwise "Waste Code" disappears if == true;
                            break;
                        }

                    case "SAMPLEREF":
                        {
                            newWaste.gsSampleRef = p.HZ_ParamValue.Trim();
                            break;
                        }

                    case "SITE":
                        {
                            newWaste.gsSite = p.HZ_ParamValue.Trim();
                            break;
                        }

                    case "STORAGELOCATION":
                        {
                            newWaste.gsStorageLocation = p.HZ_ParamValue.Trim();
                            break;
                        }

                    case "STORAGEUNIT":
                        {
                            newWaste.gsStorageUnit = p.HZ_ParamValue.Trim();
                            break;
                        }

                    case "STORAGEUNITTYPE":
                        {
                            newWaste.gsStorageUnitType = p.HZ_ParamValue.Trim();
                            break;
                        }

                    case "USESCALES":
                        {
                            if (p.HZ_ParamValue.Trim() == "YES")
                                newWaste.gbUseScales = true;
                            else
                                newWaste.gbUseScales = false;
                            break;
                        }

                    case "WASTECODE":
                        {
                            newWaste.gsWasteCode = p.HZ_ParamValue.Trim();
                            break;
                        }

                    case "WASTEQTY":
                        {
                            // Parsed with the current culture, so the decimal separator must match
                            // the device setting. A failed parse stores 0.
                            decimal tryParse = 0;
                            decimal.TryParse(p.HZ_ParamValue.Trim(), out tryParse);
                            newWaste.gdecWasteQuantity = tryParse;
                            break;
                        }

                    case "WASTEQTYMAYNOTCHANGE":
                        {
                            if (p.HZ_ParamValue.Trim() == "YES")
                                newWaste.gbWasteQtyMayNotChange = true;
                            else
                                newWaste.gbWasteQtyMayNotChange = false;
                            break;
                        }

                    case "WASTEUOM":
                        {
                            newWaste.gsWasteUOM = p.HZ_ParamValue.Trim();
                            break;
                        }

                    case "WASTEUOMMAYNOTCHANGE":
                        {
                            if (p.HZ_ParamValue.Trim() == "YES")
                                newWaste.gbWasteUOMMayNotChange = true;
                            else
                                newWaste.gbWasteUOMMayNotChange = false;
                            break;
                        }

                    case "WASTEZONE":
                        {
                            newWaste.gsWasteZone = p.HZ_ParamValue.Trim();
                            break;
                        }

                    case "CONFIRMUNITTYPE":
                        {
                            if (p.HZ_ParamValue.Trim() == "YES")
                                newWaste.gbConfirmUnitType = true;
                            else
                                newWaste.gbConfirmUnitType = false;
                            break;
                        }

                    case "OFFERTOREPRINT":
                        {
                            if (p.HZ_ParamValue.Trim() == "YES")
                                newWaste.gbParamOfferToReprint = true;
                            else
                                newWaste.gbParamOfferToReprint = false;
                            break;
                        }

                    case "PROMPTFORWASTEDATE":
                        {
                            if (p.HZ_ParamValue.Trim() == "YES")
                                newWaste.gbParamPromptForWasteDate = true;
                            else
                                newWaste.gbParamPromptForWasteDate = false;
                            break;
                        }

                    case "MOVE_TO_ZONE":
                        {
                            newWaste.gsParamMOVE_TO_ZONE = p.HZ_ParamValue.Trim();
                            break;
                        }

                    case "TO_ZONE_TERM":
                        {
                            newWaste.gsTO_ZONE_TERM = p.HZ_ParamValue.Trim();
                            break;
                        }

                    case "SetWasteDateReceived":
                        {
                            if (p.HZ_ParamValue.Trim() == "YES")
                                newWaste.gbSetWasteDateRecived = true;
                            else
                                newWaste.gbSetWasteDateRecived = false;
                            break;
                        }

                    case "WasteCompatibility":
                        {
                            if (p.HZ_ParamValue.Trim() == "YES")
                                newWaste.gbPARAMPerformWasteSpecificCompatibilityCheck = true;
                            else
                                newWaste.gbPARAMPerformWasteSpecificCompatibilityCheck = false;
                            break;
                        }

                    case "AllPrintersForSite":
                        {
                            if (p.HZ_ParamValue.Trim() == "YES")
                                newWaste.gbAllPrintersForSite = true;
                            else
                                newWaste.gbAllPrintersForSite = false;
                            break;
                        }

                    // this forces the sort order by Waste Code = Yes.
                    case "ShowWasteCodeB4Desc":
                        {
                            if (p.HZ_ParamValue.Trim() == "YES")
                                newWaste.gbShowWasteB4Desc = true;
                            else
                                newWaste.gbShowWasteB4Desc = false;
                            break;
                        }

                    case "LimitToInHouseWaste":
                        {
                            if (p.HZ_ParamValue.Trim() == "YES")
                                newWaste.gbLimitToInHouseWaste = true;
                            else
                                newWaste.gbLimitToInHouseWaste = false;
                            break;
                        }

                    case "LimitToMixedWaste":
                        {
                            if (p.HZ_ParamValue.Trim() == "YES")
                                newWaste.gbLimitToMixedWaste = true;
                            else
                                newWaste.gbLimitToMixedWaste = false;
                            break;
                        }

                    case "TareIncluded":
                        {
                            if (p.HZ_ParamValue.Trim() == "YES")
                                newWaste.gbTareIncluded = true;
                            else
                                newWaste.gbTareIncluded = false;
                            break;
                        }

                    case "AllowSelectLastWaste":
                        {
                            if (p.HZ_ParamValue.Trim() == "YES")
                                newWaste.gbAllowSelectLastWaste = true;
                            else
                                newWaste.gbAllowSelectLastWaste = false;
                            break;
                        }

                    case "WasteDateIfNotAccumu":
                        {
                            if (p.HZ_ParamValue.Trim() == "YES")
                                newWaste.gbWasteDateIfNotAccumu = true;
                            else
                                newWaste.gbWasteDateIfNotAccumu = false;
                            break;
                        }


                    case "PromptZoneCreated":
                        {
                            if (p.HZ_ParamValue.Trim() == "YES")
                                newWaste.gbPromptZoneCreated = true;
                            else
                                newWaste.gbPromptZoneCreated = false;
                            break;
                        }

                    case "PromptProceedIfDirty":
                        {
                            if (p.HZ_ParamValue.Trim() == "YES")
                                newWaste.gbPARAMPromptToProceedIfUnitIsEmptyDirtyAndRequiresCleaning = true;
                            else
                                newWaste.gbPARAMPromptToProceedIfUnitIsEmptyDirtyAndRequiresCleaning = false;
                            break;
                        }

                    case "AskContTypeTrckdItem":
                        {
                            if (p.HZ_ParamValue.Trim() == "YES")
                                newWaste.gbPARAMPromptForTheContainerTypeOfTheTrackedItem = true;
                            else
                                newWaste.gbPARAMPromptForTheContainerTypeOfTheTrackedItem = false;
                            break;
                        }

                    case "ContTypeTrckdItemREQ":
                        {
                            if (p.HZ_ParamValue.Trim() == "YES")
                                newWaste.gbContTypeTrckdItemREQ = true;
                            else
                                newWaste.gbContTypeTrckdItemREQ = false;
                            break;
                        }

                    case "NumTrckdItemLabels":
                        {
                            short tryParse = 0;
                            short.TryParse(p.HZ_ParamValue.Trim(), out tryParse);
                            newWaste.giParamNumTrckdItemLabels = tryParse;
                            break;
                        }

                    case "Printer_TrackedItem":
                        {
                            newWaste.gsPrinter_TrackedItem = p.HZ_ParamValue.Trim();
                            break;
                        }

                    case "MultipleUnits":
                        {
                            if (p.HZ_ParamValue.Trim() == "YES")
                                newWaste.gbMultipleUnits = true;
                            else
                                newWaste.gbMultipleUnits = false;
                            break;
                        }

                    case "AllowAnyUnitID":
                        {
                            // These last parameters use a compact form of the same rule: true only
                            // for the exact trimmed text "YES".
                            newWaste.gbPARAM_AllowAnyUnitID = (p.HZ_ParamValue.Trim() == "YES");
                            break;
                        }
                    case "AllowReceiveBackShippedContainer":
                        {
                            newWaste.PARAM_AllowReceiveBackShippedContainer = (p.HZ_ParamValue.Trim() == "YES");
                            break;
                        }
                    case "PromptCleanIfDirty":
                        {
                            newWaste.PARAM_PromptToCleanIfUnitIsEmptyDirtyAndRequiresCleaning = (p.HZ_ParamValue.Trim() == "YES");
                            break;
                        }
                }
            }
        }

        #endregion

        #region public methods for the UI code.
        /// <summary>
        /// Rebuilds the defaults for the given zone from AllWasteCodes, which must already be
        /// loaded. When asked, it also points the picker at a new collection holding those defaults
        /// and raises the change event. It returns true whenever it completes.
        /// </summary>
        public async Task<bool> getDefaultWasteCodes(string zone, bool populateDropdown = false)
        {
            DefaultWasteCodes.ReplaceRange(await getDefaultWasteCodes(false, zone));
            if (populateDropdown)
            {
                WasteCodes = new ObservableRangeCollection<HZP_Waste_Master>();
                WasteCodes.ReplaceRange(DefaultWasteCodes);
                OnPropertyChanged("WasteCodes");
            }
            return true;
        }

        /// <summary>
        /// Loads the waste lists on first use, then selects the code from WasteCodes, matched
        /// case-insensitively after trimming. A miss leaves WasteCode null and returns false.
        /// CreationZone must be set before the first call, because the defaults are built for its
        /// zone.
        /// </summary>
        public async Task<bool> setWasteCodeByString(string wasteCode)
        {
            if (AllWasteCodes.Count == 0) // use the AllWasteCodes because the WasteCodes could be changed after the screen entered, which would cause the user to be locked to the Default.
            {
                AllWasteCodes.ReplaceRange(await getWasteCodes(false));
                DefaultWasteCodes.ReplaceRange(await getDefaultWasteCodes(false, CreationZone.HZ_Zone));
                WasteCodes.ReplaceRange(AllWasteCodes);
                OnPropertyChanged("WasteCodes");
            }
            // The match is made against WasteCodes, which may hold only the zone defaults after
            // the picker was switched. A code outside the current list is not found.
            WasteCode = WasteCodes.Where(wc => wc.HZ_Waste.ToUpper().Trim() == wasteCode.ToUpper().Trim()).FirstOrDefault();
            if (WasteCode == null)
            {
                return false;
            }
            else
            {
                // The waste code's own UOM is applied only when the applet neither locks the UOM
                // nor configures one, and no existing unit is selected. For an existing unit,
                // DetermineAndSetTheUOMToUseForUnit decides the UOM.
                if (newWaste.gbWasteUOMMayNotChange == false)
                {
                    if (newWaste.gsWasteUOM == null || newWaste.gsWasteUOM == "")
                    {
                        if (newWaste.storageUnitObject == null)
                        {
                            await setUOMByString(WasteCode.HZ_UOM);
                        }
                    }
                }
            }
            return true;
        }

        /// <summary>
        /// Loads the unit types on first use and selects one by case-insensitive, trimmed name. A
        /// miss assigns null through the setter, which clears tare, capacity and load limit, and
        /// returns false.
        /// </summary>
        public async Task<bool> setStorageUnitTypeByString(string storageUnitType)
        {
            if (UnitTypes.Count == 0)
            {
                UnitTypes.ReplaceRange(await getUnitTypes(false));
            }
            StorageUnitType = UnitTypes.Where(wc => wc.HZ_UnitType.ToUpper().Trim() == storageUnitType.ToUpper().Trim()).FirstOrDefault();
            if (StorageUnitType == null)
            {
                return false;
            }
            return true;
        }

        /// <summary>
        /// Looks up the unit id, optionally across all sites, and takes the first match. Assigning
        /// it through StorageUnitObject re-derives the status and current weight. On success it
        /// records the id, loads the unit's tracked items and resolves the unit's site.
        /// </summary>
        public async Task<bool> setStorageUnitByString(string storageUnit, bool checkAllSites = false)
        {
            var SUTs = await StoreManager.StorageUnitStore.GetStorageUnitsByUnit(false, storageUnit, checkAllSites);
            StorageUnitObject = ((List<HZP_Storage_Units>)SUTs).FirstOrDefault();
            if (StorageUnitObject == null)
            {
                // An unknown id is kept in StorageUnit only when the AllowAnyUnitID parameter is
                // set. Otherwise StorageUnit keeps its previous value and the site is cleared.
                if (newWaste.gbPARAM_AllowAnyUnitID)
                {
                    StorageUnit = storageUnit;
                }
                ContainersSiteObject = null;
                return false;
            }
            else
            {
                StorageUnit = storageUnit;
                var TIDs = await StoreManager.TrackingidStore.GetTrackingidsForStorageUnit(StorageUnit, false);
                TrackingIDs = (List<HZP_TrackingID>)TIDs;

                await SetContainerSiteObjectFromContainersSiteID(StorageUnitObject.HZ_Site);
            }
            return true;
        }

        public async Task<bool> setStorageUnitFromHistoryByString(string storageUnit)
        {
            var SUTs = await StoreManager.StorageUnitHistoryStore.GetStorageUnitHistoryForUnit(storageUnit);
            List<HZP_Storage_Unit_History> sUnitHistory = (List<HZP_Storage_Unit_History>)SUTs;
            if (sUnitHistory == null || sUnitHistory.Count() == 0)
            {
                StorageUnitHistoryObject = null;
                ContainersSiteObject = null;
                return false;
            }
            else
            {
                // The last record in the order the store returns is taken as the unit's history
                // entry, and its site is resolved.
                StorageUnitHistoryObject = sUnitHistory.Last();
                await SetContainerSiteObjectFromContainersSiteID(StorageUnitHistoryObject.HZ_Site);
            }
            return true;
        }

        /// <summary>
        /// Sums HZ_OriginalQty over the loaded tracked items without conversion and appends the
        /// unit's tare UOM. For example, items of 10 and 15 with "KG" give a sum of 25 followed by
        /// " KG currently in unit". It contains no await, so it completes synchronously. With no
        /// unit id it returns an empty string.
        /// </summary>
        public async Task<string> setStorageUnitCurQty()
        {
            if (StorageUnit != null && StorageUnit != "")
            {
                var curUnitQty = TrackingIDs.Sum(t => t.HZ_OriginalQty);
                return curUnitQty.ToString() + " " + StorageUnitObject?.HZ_TareUOM + " currently in unit";
            }
            else
            {
                return "";
            }
        }
        /// <summary>
        /// Returns the selected type's capacity and tare UOM, or an empty string when no type is
        /// chosen or its capacity is zero.
        /// </summary>
        public string setStorageUnitTypeMazQty()
        {
            if (StorageUnitType != null)
            {
                if (StorageUnitType.HZ_MaxQty != 0)
                {
                    return StorageUnitType.HZ_MaxQty.ToString() + " " + StorageUnitType.HZ_TareUOM;
                }
                else
                {
                    return "";
                }
            }
            else
            {
                return "";
            }

        }

        /// <summary>
        /// Follows the same pattern as the other set...ByString methods: load the list once if
        /// empty, match case-insensitively, and let a miss assign null and return false.
        /// </summary>
        public async Task<bool> setProjectByString(string project)
        {
            if (Projects.Count <= 0)
            {
                Projects.ReplaceRange(await StoreManager.ProjectStore.GetItemsAsync(false));
            }
            Project = Projects.Where(p => p.HZ_Project.ToUpper().Trim() == project.ToUpper()).FirstOrDefault();
            if (Project == null)
            {
                return false;
            }
            return true;
        }

        /// <summary>
        /// Creation and move zones share the Zones list, so whichever setter runs first loads it
        /// for both.
        /// </summary>
        public async Task<bool> setCreateZoneByString(string zone)
        {
            if (Zones.Count <= 0)
            {
                Zones.ReplaceRange(await StoreManager.ZoneStore.GetItemsAsync(false));
            }
            CreationZone = Zones.Where(z => z.HZ_Zone.ToUpper().Trim() == zone.ToUpper()).FirstOrDefault();
            if (CreationZone == null)
            {
                return false;
            }
            return true;
        }
        public async Task<bool> setMoveZoneByString(string zone)
        {
            if (Zones.Count <= 0)
            {
                Zones.ReplaceRange(await StoreManager.ZoneStore.GetItemsAsync(false));
            }
            MoveZone = Zones.Where(z => z.HZ_Zone.ToUpper().Trim() == zone.ToUpper()).FirstOrDefault();
            if (MoveZone == null)
            {
                return false;
            }
            return true;
        }

        /// <summary>
        /// Chooses only among enabled UOMs, since getUMOTypes filters them. A miss still assigns
        /// null through the UOM setter, which resets both quantities and recalculates before
        /// returning false.
        /// </summary>
        public async Task<bool> setUOMByString(string uom)
        {
            if (UOM_Types.Count <= 0)
            {
                UOM_Types.ReplaceRange(await getUMOTypes(false));

            }
            UOM = UOM_Types.Where(u => u.HZ_UOM.ToUpper().Trim() == uom.ToUpper()).FirstOrDefault();
            if (UOM == null)
            {
                return false;
            }
            return true;
        }

        /// <summary>
        /// Decides the UOM for the chosen unit or type. A unit holding quantified waste adopts the
        /// original UOM of its first tracked item. Unquantified contents force the percentage UOM.
        /// Otherwise the WASTEUOM parameter wins, and failing that the tare UOM of the unit or
        /// type. Being async void, callers continue before any awaited lookup ends.
        /// </summary>
        public async void DetermineAndSetTheUOMToUseForUnit()
        {
            if (StorageUnitObject != null) // existing unit
            {
                if (QuantifiedStatusOfWasteInUnit == eUnitWasteQuantifiedStatus.Quantified)
                {
                    // basically force the uom to be the same as what is in the unit.
                    HZP_TrackingID tmpHold = TrackingIDs.Where(t => t.HZ_Unit.ToUpper().Trim() == StorageUnitObject.HZ_Unit.ToUpper()).FirstOrDefault();
                    // Takes the first tracked item belonging to the unit. A quantified status
                    // implies the unit holds tracked items, and TrackingIDs must already be loaded
                    // for it.
                    await setUOMByString(tmpHold.HZ_OriginalUOM.ToUpper());
                }
                else if (QuantifiedStatusOfWasteInUnit == eUnitWasteQuantifiedStatus.UnQuantified)
                {
                    // basically force the uom to be a % (as this is all that is supported for unquantifed waste) (hence forcing the percent form).
                    await setUOMByString(Globals.PercentageUom.ToUpper().Trim());
                }
                else if (string.IsNullOrWhiteSpace(newWaste.gsWasteUOM) == true)
                {
                    // Matches the tare UOM exactly, including case, against UOM_Types as already
                    // loaded. No match sets the UOM to null.
                    UOM = UOM_Types.Where(u => u.HZ_UOM == StorageUnitObject.HZ_TareUOM).FirstOrDefault();
                }
                else
                {
                    await setUOMByString(newWaste.gsWasteUOM);
                }
            }
            else if (StorageUnitType != null) // NEW UNIT
            {
                if (string.IsNullOrWhiteSpace(newWaste.gsWasteUOM) == true)
                {
                    UOM = UOM_Types.Where(u => u.HZ_UOM == StorageUnitType.HZ_TareUOM).FirstOrDefault();
                }
                else
                {
                    await setUOMByString(newWaste.gsWasteUOM);
                }
            }
        }

        /// <summary>
        /// The printer list depends on the AllPrintersForSite parameter: every printer, or only
        /// those in the user's zone. The list is loaded once and shared with the tracked-item
        /// printer, so whichever setter runs first decides its contents.
        /// </summary>
        public async Task<bool> setStorageUnitPrinterByString(string printer)
        {
            if (Printers.Count <= 0)
            {
                if (newWaste.gbAllPrintersForSite == true)
                {
                    Printers.ReplaceRange(await StoreManager.PrinterStore.GetItemsAsync(false));
                }
                else
                {
                    Printers.ReplaceRange(await StoreManager.PrinterStore.GetItemsByZoneAsync(false, Globals.user.HZ_Zone));
                }
            }
            StorageUnitPrinter = Printers.Where(u => u.HZ_Printer.ToUpper().Trim() == printer.ToUpper()).FirstOrDefault();
            if (StorageUnitPrinter == null)
            {
                return false;
            }
            return true;
        }

        public async Task<bool> setTrackingidPrinterByString(string printer)
        {
            if (Printers.Count <= 0)
            {
                if (newWaste.gbAllPrintersForSite == true)
                {
                    Printers.ReplaceRange(await StoreManager.PrinterStore.GetItemsAsync(false));
                }
                else
                {
                    Printers.ReplaceRange(await StoreManager.PrinterStore.GetItemsByZoneAsync(false, Globals.user.HZ_Zone));
                }
            }
            TrackingidPrinter = Printers.Where(u => u.HZ_Printer.ToUpper().Trim() == printer.ToUpper()).FirstOrDefault();
            if (TrackingidPrinter == null)
            {
                return false;
            }
            return true;
        }

        /// <summary>
        /// Passes the zone-type name straight to the store and returns its result.
        /// </summary>
        public async Task<HZP_Zone_Types> getZoneTypeByString(string zoneType)
        {
            return await StoreManager.ZoneTypesStore.GetZoneTypeByName(zoneType);
        }

        #endregion
        #region public methods for commands

        /// <summary>
        /// The command is created on first read and reused after that.
        /// </summary>
        ICommand forceRefreshCommand;
        public ICommand ForceRefreshCommand
        {
            get
            {
                return forceRefreshCommand ?? (forceRefreshCommand = new Command(async () => await ExecuteForceRefreshCommandAsync()));
            }
        }

        /// <summary>
        /// Passes true, but ExecuteLoadAllCommandAsync overrides its force argument, so a forced
        /// refresh loads the same way as a normal load.
        /// </summary>
        async Task ExecuteForceRefreshCommandAsync()
        {
            await ExecuteLoadAllCommandAsync(true);
        }

        /// <summary>
        /// Fetches the waste profiles allowed by the in-house and mixed-waste parameters. They are
        /// sorted by code when ShowWasteCodeB4Desc is set, otherwise by description.
        /// </summary>
        async Task<IEnumerable<HZP_Waste_Master>> getWasteCodes(bool force)
        {
            List<HZP_Waste_Master> FillWasteCodes = (List<HZP_Waste_Master>)await StoreManager.WasteMasterStore.GetWasteProfilesForUserSiteOrNotSiteSpecific(false, newWaste.gbLimitToInHouseWaste, newWaste.gbLimitToMixedWaste);
            if (newWaste.gbShowWasteB4Desc == true)
            {
                FillWasteCodes = FillWasteCodes.OrderBy(w => w.HZ_Waste).ToList();
            }
            else
            {
                FillWasteCodes = FillWasteCodes.OrderBy(w => w.HZ_Description).ToList();
            }
            return FillWasteCodes;
        }

        async Task<IEnumerable<HZP_Waste_Master>> getDefaultWasteCodes(bool force, string zone)
        {
            // An inner join of AllWasteCodes with the zone's cross-references. A code
            // cross-referenced twice appears twice, and an empty AllWasteCodes yields no defaults.
            var XRefs = (List<HZP_XRef_Zone_Waste>)await StoreManager.XRef_Zone_WasteStore.GetItemsForZoneAsync(false, zone);
            var wasteXRefs = from w in AllWasteCodes
                             join x in XRefs on w.HZ_Waste equals x.HZ_Waste
                             select w;
            var FillWasteCodes = wasteXRefs;
            // Sorting uses the same parameter as getWasteCodes. An empty result is returned
            // unsorted.
            if (FillWasteCodes != null && FillWasteCodes.Count() > 0)
            {
                if (newWaste.gbShowWasteB4Desc == true)
                {
                    FillWasteCodes = FillWasteCodes.OrderBy(w => w.HZ_Waste).ToList();
                }
                else
                {
                    FillWasteCodes = FillWasteCodes.OrderBy(w => w.HZ_Description).ToList();
                }
            }
            return FillWasteCodes;
        }

        /// <summary>
        /// These loaders each return the whole list from their store, cast to a concrete list.
        /// </summary>
        async Task<IEnumerable<HZP_Storage_Unit_Types>> getUnitTypes(bool force)
        {
            return (List<HZP_Storage_Unit_Types>)await StoreManager.StorageUnitTypeStore.GetItemsAsync(false);
        }
        async Task<IEnumerable<HZP_Zone>> getZones(bool force)
        {
            return (List<HZP_Zone>)await StoreManager.ZoneStore.GetItemsAsync(false);
        }
        async Task<IEnumerable<HZT_LabSmall_Containers>> getContainerTypes(bool force)
        {
            return (List<HZT_LabSmall_Containers>)await StoreManager.LabSmallContainersStore.GetItemsAsync(false);
        }
        /// <summary>
        /// Keeps only UOMs whose enabled flag is "Y" after trimming and upper-casing. A null flag
        /// is excluded because ?. yields null.
        /// </summary>
        async Task<IEnumerable<HZT_UOM_Types>> getUMOTypes(bool force)
        {
            var tmpHold = await StoreManager.UOMTypeStore.GetItemsAsync(false);
            var tmpFinal = tmpHold.Where(u => u.HZ_Enabled_YN?.ToUpper().Trim() == "Y").ToList();
            return tmpFinal;
        }
        async Task<IEnumerable<HZP_Printers>> getPrinters(bool force)
        {
            return (List<HZP_Printers>)await StoreManager.PrinterStore.GetItemsAsync(false);
        }
        async Task<IEnumerable<HZP_Projects>> getProjects(bool force)
        {
            return (List<HZP_Projects>)await StoreManager.ProjectStore.GetItemsAsync(false);
        }
        async Task<IEnumerable<HZP_Scales>> getScales(bool force)
        {
            return (List<HZP_Scales>)await StoreManager.ScaleStore.GetItemsAsync(false);
        }

        /// <summary>
        /// The command parameter is an int: 0 shows all waste codes and 1 shows the zone defaults.
        /// </summary>
        ICommand loadWasteCodesCommand;
        public ICommand LoadWasteCodesCommand
        {
            get
            {
                return loadWasteCodesCommand ?? (loadWasteCodesCommand = new Command<int>(f => ExecuteLoadWasteCodesCommand(f)));
            }
        }

        /// <summary>
        /// For the AutoComplete to list the correct waste 
        /// codes (depending on the state of gbPromtWasteCode parameter)".
        /// </summary>
        /// <param name="type">0 = AllWasteCodes; 1 = DefaultWasteCodes</param>
        /// <returns></returns>
        bool ExecuteLoadWasteCodesCommand(int type = 0)
        {
            // Guarded by IsBusy, so a call made while a load is running returns false and changes
            // nothing. Other type values change no list and only raise the event. Exceptions are
            // swallowed, and IsBusy is cleared in finally.
            if (IsBusy)
            {
                return false;
            }

            try
            {
                IsBusy = true;
                if (type == 0)
                {
                    // A new collection is assigned rather than the current one being refilled, so
                    // the picker receives a different list object when
                    // PropertyChanged("WasteCodes") is raised below.
                    if (WasteCodes != AllWasteCodes)
                    {
                        WasteCodes = new ObservableRangeCollection<HZP_Waste_Master>();
                        WasteCodes.ReplaceRange(AllWasteCodes);
                    }
                }
                if (type == 1)
                {
                    if (WasteCodes != DefaultWasteCodes)
                    {
                        WasteCodes = new ObservableRangeCollection<HZP_Waste_Master>();
                        WasteCodes.ReplaceRange(DefaultWasteCodes);
                    }
                }
                OnPropertyChanged("WasteCodes");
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

        ICommand loadAllCommand;

        public ICommand LoadAllCommand
        {
            get
            {
                return loadAllCommand ?? (loadAllCommand = new Command<bool>(async f => await ExecuteLoadAllCommandAsync(f)));
            }
        }
        /// <summary>
        /// Loads every lookup list for the screen. IsBusy blocks a second concurrent run, which
        /// returns false. Any exception inside is swallowed, so the method returns true even when a
        /// load fails part way. CreationZone must be set, because its zone and waste code are read.
        /// </summary>
        public async Task<bool> ExecuteLoadAllCommandAsync(bool force = false)
        {
            if (IsBusy)
            {
                return false;
            }
            try
            {
                force = false; // would force else... no difference... could loose edit!
                IsBusy = true;
                // The waste lists are reloaded on every call, all codes before the defaults that
                // join against them. The other lists are fetched only while they are empty.
                AllWasteCodes.ReplaceRange(await getWasteCodes(force));
                DefaultWasteCodes.ReplaceRange(await getDefaultWasteCodes(force, CreationZone.HZ_Zone));
                if (UOMs.Count <= 0)
                {
                    try
                    {
                        UOMs = (await StoreManager.UOMStore.GetItemsAsync(false)).ToList();
                    }
                    catch (Exception)
                    {
                    }
                }
                // The picker list is filled from all codes only when it is empty, so a list the
                // user switched to is not overwritten.
                if (WasteCodes.Count <= 0)
                {
                    WasteCodes.ReplaceRange(AllWasteCodes);
                    OnPropertyChanged("WasteCodes");
                }
                if (UnitTypes.Count <= 0)
                {
                    UnitTypes.ReplaceRange(await getUnitTypes(force));
                }
                if (ContainerTypes.Count <= 0)
                {
                    ContainerTypes.ReplaceRange(await getContainerTypes(force));
                }
                if (UOM_Types.Count <= 0)
                {
                    UOM_Types.ReplaceRange(await getUMOTypes(force));
                }
                if (newWaste.gbAllPrintersForSite == true)
                {
                    if (Printers.Count <= 0)
                    {
                        Printers.ReplaceRange(await StoreManager.PrinterStore.GetItemsAsync(false));
                    }
                }
                else
                {
                    if (Printers.Count <= 0)
                    {
                        Printers.ReplaceRange(await StoreManager.PrinterStore.GetItemsByZoneAsync(false, Globals.user.HZ_Zone));
                    }
                }
                if (Projects.Count <= 0)
                {
                    Projects.ReplaceRange(await getProjects(force));
                }
                if (Scales.Count <= 0)
                {
                    Scales.ReplaceRange(await getScales(force));
                }
                // A creation zone with a default waste code preselects that code, which may also
                // set the UOM and start the default-weight lookup.
                if (CreationZone.HZ_Waste != null)
                {
                    await setWasteCodeByString(CreationZone.HZ_Waste);
                }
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
    }
}
