using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using System.Windows.Input;
using HazMat.DataObjects;
using HazMat.DataObjects.HelperObjects;
using HazMat.Utils.Helpers;
using HazMatDLL;
using MvvmHelpers;
using Xamarin.Forms;

namespace HazMat.Clients.Portable
{
    /// <summary>
    /// Screen model for adding storage units to a shipment (HZ1040). A shipment is chosen, the units
    /// to add are found by batch, by unit ID or by zone, and the units switched on are added to the
    /// shipment by AddUnitsToShipment of the business library.
    /// </summary>
    public class AddShipmentViewModel : ViewModelBase
    {
        public ShipmentObject shipmentObject;

        public ObservableRangeCollection<HZP_ShippingIDs> ShippingIDs { get; } = new ObservableRangeCollection<HZP_ShippingIDs>();
        public ObservableRangeCollection<HZP_Zone> Zones { get; } = new ObservableRangeCollection<HZP_Zone>();
        public ObservableRangeCollection<HZP_Batch_Info> Batches { get; } = new ObservableRangeCollection<HZP_Batch_Info>();

        /// <summary>
        /// The units found by the filter, to be added to the shipment.
        /// </summary>
        public ObservableRangeCollection<Storage_Xref_Waste> StorageUnitsToAdd { get; } = new ObservableRangeCollection<Storage_Xref_Waste>();
        public ObservableRangeCollection<GroupedStorageUnitCollection<string, Storage_Xref_Waste>> StorageUnitsToAddGrouped { get; set; } = new ObservableRangeCollection<GroupedStorageUnitCollection<string, Storage_Xref_Waste>>();
        public ObservableRangeCollection<GroupedStorageUnitCollection<string, Storage_Xref_Waste>> StorageUnitsToAddGroupedCopy { get; set; } = new ObservableRangeCollection<GroupedStorageUnitCollection<string, Storage_Xref_Waste>>();

        /// <summary>
        /// The units already on the chosen shipment.
        /// </summary>
        public ObservableRangeCollection<Storage_Xref_Waste> StorageUnitsOnShipment { get; } = new ObservableRangeCollection<Storage_Xref_Waste>();
        public ObservableRangeCollection<GroupedStorageUnitCollection<string, Storage_Xref_Waste>> StorageUnitsOnShipmentGrouped { get; set; } = new ObservableRangeCollection<GroupedStorageUnitCollection<string, Storage_Xref_Waste>>();
        public ObservableRangeCollection<GroupedStorageUnitCollection<string, Storage_Xref_Waste>> StorageUnitsOnShipmentGroupedCopy { get; set; } = new ObservableRangeCollection<GroupedStorageUnitCollection<string, Storage_Xref_Waste>>();

        /// <summary>
        /// The batch number, unit ID or zone to look for; FilterBy says which: 0 batch, 1 unit, 2
        /// zone.
        /// </summary>
        public string Filter { get; set; }
        public int FilterBy { get; set; }

        /// <summary>
        /// Set by MoveUnits when some units failed and at least one went onto the shipment, so the
        /// changes are still synced.
        /// </summary>
        public bool thereWasAnErrorButatLeastOneTransactionWasSuccessful { get; set; }

        Task shippingIDsLoading;
        readonly SemaphoreSlim unitsOnShipmentLoading = new SemaphoreSlim(1, 1);

        public AddShipmentViewModel(INavigation navigation, List<HZP_MobileMenusAppletDetails> appParams) : base(navigation)
        {
            shipmentObject = new ShipmentObject();

            SetParams(appParams);
        }

        /// <summary>
        /// Parameter names are trimmed and matched case-sensitively. A flag is true only when its
        /// value is "YES" in any case.
        /// </summary>
        void SetParams(List<HZP_MobileMenusAppletDetails> appParams)
        {
            foreach (HZP_MobileMenusAppletDetails p in appParams)
            {
                switch (p.HZ_ParamName.Trim())
                {
                    case "SHIPPINGID":
                        shipmentObject.gsSHIPPINGID = p.HZ_ParamValue.Trim();
                        break;
                    case "AUDITING":
                        shipmentObject.gbAUDITING = (p.HZ_ParamValue.ToUpper().Trim() == "YES");
                        break;
                    case "UNCLASSUNQTYWASTE":
                        shipmentObject.gbUNCLASSUNQTYWASTE = (p.HZ_ParamValue.ToUpper().Trim() == "YES");
                        break;
                    case "AllowEmptyUnits":
                        shipmentObject.gbAllowEmptyUnits = (p.HZ_ParamValue.ToUpper().Trim() == "YES");
                        break;
                    case "TransferWasteToBulkContainerIfBulkShipment":
                        shipmentObject.PARAM_TransferWasteToBulkContainerIfBulkShipment = (p.HZ_ParamValue.ToUpper().Trim() == "YES");
                        break;
                    case "RestrictEmptyContainersThatAreDirtyAndRequireCleaning":
                        shipmentObject.PARAM_RestrictEmptyContainersThatAreDirtyAndRequireCleaning = (p.HZ_ParamValue.ToUpper().Trim() == "YES");
                        break;
                    default:
                        break;
                }
            }
        }

        public HZP_ShippingIDs ShippingIDsObject
        {
            get { return shipmentObject.ShippingIDsObject; }
            set
            {
                if (shipmentObject.ShippingIDsObject != value)
                {
                    shipmentObject.ShippingIDsObject = value;
                    shipmentObject.ShippingID = value == null ? null : value.HZ_ShippingID;
                    OnPropertyChanged(nameof(ShippingIDsObject));
                }
            }
        }

        /// <summary>
        /// The units that are sent to the shipment; the page fills it with the units switched on.
        /// </summary>
        public List<Storage_Xref_Waste> ShipmentUnits
        {
            get { return shipmentObject.shipmentUnits; }
            set { shipmentObject.shipmentUnits = value; }
        }

        bool noSessionsFound;
        public bool NoSessionsFound
        {
            get { return noSessionsFound; }
            set { SetProperty(ref noSessionsFound, value, "NoSessionsFound"); }
        }

        /// <summary>
        /// The shipped date of the unit last looked up by ID, null when it has not been shipped.
        /// </summary>
        DateTime? dateTimeShipped;
        public DateTime? DateTimeShipped
        {
            get { return dateTimeShipped; }
            set { SetProperty(ref dateTimeShipped, value, "DateTimeShipped"); }
        }

        /// <summary>
        /// The shipment that the unit last looked up by ID already belongs to, "" when none.
        /// </summary>
        string unitsShippingID = "";
        public string UnitsShippingID
        {
            get { return unitsShippingID; }
            set { SetProperty(ref unitsShippingID, value, "UnitsShippingID"); }
        }

        ICommand loadPickersCommand;

        /// <summary>
        /// Loads the shipments, zones and batches that the pickers offer.
        /// </summary>
        public ICommand LoadPickersCommand =>
            loadPickersCommand ?? (loadPickersCommand = new Command<bool>(async (bool force) => await ExecuteLoadPickersAsync(force)));

        async Task ExecuteLoadPickersAsync(bool force = false)
        {
            await PopulateShippingIDsAsync(force);

            if (Zones.Count <= 0)
                Zones.ReplaceRange(await StoreManager.ZoneStore.GetItemsForSiteAsync(Globals.user.HZ_Site));

            if (Batches.Count <= 0)
                Batches.ReplaceRange(await StoreManager.Batch_InfoStore.GetBatchesForSite(Globals.user.HZ_Site, true, force));
        }

        /// <summary>
        /// One load of the shipments is shared by every caller: the three tabs and the picker load
        /// start together, and a second load would fill the list with new objects that the chosen
        /// shipment is not one of.
        /// </summary>
        Task PopulateShippingIDsAsync(bool force)
        {
            return shippingIDsLoading ?? (shippingIDsLoading = LoadShippingIDsAsync(force));
        }

        /// <summary>
        /// The shipments produced at the user's site that have not been shipped yet (the store's
        /// GetShipments); force pulls them from the server first.
        /// </summary>
        async Task LoadShippingIDsAsync(bool force)
        {
            if (force)
                await StoreManager.ShippingIDsStore.GetItemsAsync(true);

            ShippingIDs.ReplaceRange((await StoreManager.ShippingIDsStore.GetShipments()).OrderBy(s => s.HZ_ShippingID));
        }

        /// <summary>
        /// Chooses the shipment with the given ID, ignoring case and surrounding spaces. Returns
        /// false and clears the choice when it is not one of the shipments offered.
        /// </summary>
        public async Task<bool> setShippingIDByString(string shippingID)
        {
            await PopulateShippingIDsAsync(false);

            ShippingIDsObject = ShippingIDs.Where(s => s.HZ_ShippingID.ToUpper().Trim() == shippingID.ToUpper().Trim()).FirstOrDefault();

            return ShippingIDsObject != null;
        }

        /// <summary>
        /// Loads the units already on the chosen shipment; force pulls the units from the server
        /// first.
        /// </summary>
        public async Task ExecutePopulateStorageUnitsAsync(bool force = false)
        {
            // The basic page and the added-units tab both ask for the units when the shipment
            // changes; the loads run one after the other.
            await unitsOnShipmentLoading.WaitAsync();
            try
            {
                IsBusy = true;

                if (ShippingIDsObject == null)
                {
                    StorageUnitsOnShipment.ReplaceRange(new List<Storage_Xref_Waste>());
                }
                else
                {
                    var units = await StoreManager.StorageUnitStore.GetStorageUnitsByShipment(force, ShippingIDsObject.HZ_ShippingID, false);
                    StorageUnitsOnShipment.ReplaceRange(await getStorage_Xref_Waste(units, false));
                }

                SortUnits();
            }
            finally
            {
                IsBusy = false;
                unitsOnShipmentLoading.Release();
            }
        }

        /// <summary>
        /// By unit (FilterBy 1) the unit with the Filter ID is added to the units to add, unless it
        /// does not exist (NoSessionsFound), has been shipped (DateTimeShipped) or is already on a
        /// shipment (UnitsShippingID). By batch (0) or zone (2) the units to add are replaced by the
        /// units of that batch or zone that are on no shipment; an empty Filter clears them. Found
        /// units start switched on.
        /// </summary>
        public async Task ExecuteFilterStorageUnitsAsync(bool force = false)
        {
            try
            {
                IsBusy = true;
                NoSessionsFound = false;
                DateTimeShipped = null;
                UnitsShippingID = "";

                if (FilterBy == 1)
                {
                    if (string.IsNullOrWhiteSpace(Filter))
                        return;

                    HZP_Storage_Units unit = (await StoreManager.StorageUnitStore.GetStorageUnitsByUnit(force, Filter)).FirstOrDefault();

                    if (unit == null)
                    {
                        NoSessionsFound = true;
                        return;
                    }

                    if (unit.HZ_DateTimeShipped != null)
                    {
                        DateTimeShipped = unit.HZ_DateTimeShipped;
                        return;
                    }

                    if (!string.IsNullOrWhiteSpace(unit.HZ_Shippingid))
                    {
                        UnitsShippingID = unit.HZ_Shippingid.Trim();
                        return;
                    }

                    // A unit scanned twice is listed once.
                    if (StorageUnitsToAdd.Any(u => u.HZ_Unit.ToUpper().Trim() == unit.HZ_Unit.ToUpper().Trim()))
                        return;

                    StorageUnitsToAdd.AddRange(await getStorage_Xref_Waste(new List<HZP_Storage_Units> { unit }, true));
                }
                else if (string.IsNullOrWhiteSpace(Filter))
                {
                    StorageUnitsToAdd.ReplaceRange(new List<Storage_Xref_Waste>());
                }
                else
                {
                    IEnumerable<HZP_Storage_Units> units = new List<HZP_Storage_Units>();

                    if (FilterBy == 0)
                        units = await StoreManager.StorageUnitStore.GetStorageUnitsByBatch(force, Filter);
                    else if (FilterBy == 2)
                        units = await StoreManager.StorageUnitStore.GetStorageUnitsByZone(force, Filter);

                    var notOnAShipment = units.Where(u => string.IsNullOrWhiteSpace(u.HZ_Shippingid) && u.HZ_DateTimeShipped == null).ToList();

                    NoSessionsFound = notOnAShipment.Count == 0;
                    StorageUnitsToAdd.ReplaceRange(await getStorage_Xref_Waste(notOnAShipment, true));
                }

                SortToAddUnits();
            }
            finally
            {
                IsBusy = false;
            }
        }

        /// <summary>
        /// The units as list rows, each with the description of its last waste for the grouping.
        /// </summary>
        async Task<List<Storage_Xref_Waste>> getStorage_Xref_Waste(IEnumerable<HZP_Storage_Units> storageUnits, bool isMoving)
        {
            List<HZP_Storage_Units> units = storageUnits.ToList();
            if (units.Count == 0)
                return new List<Storage_Xref_Waste>();

            List<HZP_Waste_Master> wasteMasters = (await StoreManager.WasteMasterStore.GetWasteProfilesForContainersLastWasteIDs(units)).ToList();

            return (from unit in units
                    let waste = wasteMasters.FirstOrDefault(w => unit.HZ_LastWaste != null && w.HZ_Waste.ToUpper().Trim() == unit.HZ_LastWaste.ToUpper().Trim())
                    select new Storage_Xref_Waste()
                    {
                        HZ_InstallationCode = unit.HZ_InstallationCode,
                        HZ_Waste = unit.HZ_LastWaste,
                        HZ_Description = waste == null ? string.Empty : waste.HZ_Description,
                        HZ_HazardClass = waste == null ? string.Empty : waste.HZ_HazardClass,
                        HZ_ShippingID = unit.HZ_Shippingid,
                        HZ_Unit = unit.HZ_Unit,
                        HZ_UnitType = unit.HZ_UnitType,
                        HZ_Site = unit.HZ_Site,
                        HZ_Zone = unit.HZ_Zone,
                        HZ_Location = unit.HZ_Location,
                        HZ_TopHazard = unit.HZ_TopHazard,
                        HZ_LotNumber = unit.HZ_LotNumber,
                        HZ_Clean = unit.HZ_Clean,
                        HZ_GPS = unit.HZ_GPS,
                        HZ_DateTimeCompliance = unit.HZ_DateTimeCompliance,
                        HZ_DateTimeShipped = unit.HZ_DateTimeShipped,
                        IsVisible = true,
                        IsMoving = isMoving
                    }).ToList();
        }

        /// <summary>
        /// Groups the units to add by waste, for the list and its copy.
        /// </summary>
        public void SortToAddUnits()
        {
            StorageUnitsToAddGrouped.ReplaceRange(StorageUnitsToAdd.FilterAndGroupByWaste());
            StorageUnitsToAddGroupedCopy.ReplaceRange(StorageUnitsToAdd.FilterAndGroupByWaste());
        }

        /// <summary>
        /// Groups the units on the shipment by waste, for the list and its copy.
        /// </summary>
        public void SortUnits()
        {
            StorageUnitsOnShipmentGrouped.ReplaceRange(StorageUnitsOnShipment.FilterAndGroupByWaste());
            StorageUnitsOnShipmentGroupedCopy.ReplaceRange(StorageUnitsOnShipment.FilterAndGroupByWaste());
        }

        /// <summary>
        /// Adds ShipmentUnits to the chosen shipment for the signed-in user. The business library
        /// returns one message per unit that failed (named by ErrorTargetID) and a closing summary.
        /// </summary>
        public async Task<List<Msg_Action>> MoveUnits()
        {
            thereWasAnErrorButatLeastOneTransactionWasSuccessful = false;

            AddUnitsToShipment addUnits = new AddUnitsToShipment();
            List<Msg_Action> results = await addUnits.addUnitsToShipment(shipmentObject, Globals.user);

            int failedUnits = results.Where(m => !string.IsNullOrEmpty(m.ErrorTargetID)).Select(m => m.ErrorTargetID).Distinct().Count();
            thereWasAnErrorButatLeastOneTransactionWasSuccessful = failedUnits > 0 && failedUnits < ShipmentUnits.Count;

            return results;
        }

        /// <summary>
        /// This is async void, so callers cannot await it. The stores that the shipment changes
        /// touch are synced one after another.
        /// </summary>
        public async void SyncCreated()
        {
            IConnection connection = DependencyService.Get<IConnection>(DependencyFetchTarget.GlobalInstance);

            // Sync runs only when auto sync is on, and on a cellular connection only if cellular
            // sync is also allowed; any other connection type always qualifies.
            if (Globals.AutoSyncAfterTrans_YN == "Y" &&
                ((Globals.AllowSyncOnCellular_YN == "Y" && connection.ActiveConnectionType() == ConnectionTypes.Cellular) || (connection.ActiveConnectionType() != ConnectionTypes.Cellular)))
            {
                await StoreManager.Client_NextIDsStore.SyncAsync();
                await StoreManager.StorageUnitStore.SyncAsync();
                await StoreManager.TrackingidStore.SyncAsync();
                await StoreManager.ShippingIDsStore.SyncAsync();
                await StoreManager.SystemHistoryStore.SyncAsync();
            }
        }
    }
}
