using System;
using System.Collections.Generic;
using System.Linq;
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
    /// Screen model for removing storage units from a shipment (HZ1041). A shipment is chosen, its
    /// units are listed, optionally narrowed by batch, unit ID or zone, and the units switched off
    /// are taken off the shipment by RemoveUnitsFromShipment of the business library.
    /// </summary>
    public class RemoveShipmentViewModel : ViewModelBase
    {
        public ShipmentObject shipmentObject;

        public ObservableRangeCollection<HZP_ShippingIDs> ShippingIDs { get; } = new ObservableRangeCollection<HZP_ShippingIDs>();
        public ObservableRangeCollection<HZP_Zone> Zones { get; } = new ObservableRangeCollection<HZP_Zone>();
        public ObservableRangeCollection<HZP_Batch_Info> Batches { get; } = new ObservableRangeCollection<HZP_Batch_Info>();

        /// <summary>
        /// The units on the chosen shipment that match the filter.
        /// </summary>
        public ObservableRangeCollection<Storage_Xref_Waste> StorageUnits { get; } = new ObservableRangeCollection<Storage_Xref_Waste>();
        public ObservableRangeCollection<GroupedStorageUnitCollection<string, Storage_Xref_Waste>> StorageUnitsGrouped { get; set; } = new ObservableRangeCollection<GroupedStorageUnitCollection<string, Storage_Xref_Waste>>();
        public ObservableRangeCollection<GroupedStorageUnitCollection<string, Storage_Xref_Waste>> StorageUnitsGroupedCopy { get; set; } = new ObservableRangeCollection<GroupedStorageUnitCollection<string, Storage_Xref_Waste>>();

        /// <summary>
        /// The batch number, unit ID or zone that narrows the list; FilterBy says which: 0 batch,
        /// 1 unit, 2 zone. An empty Filter lists every unit on the shipment.
        /// </summary>
        public string Filter { get; set; }
        public int FilterBy { get; set; }

        Task shippingIDsLoading;

        public RemoveShipmentViewModel(INavigation navigation, List<HZP_MobileMenusAppletDetails> appParams) : base(navigation)
        {
            shipmentObject = new ShipmentObject();

            SetParams(appParams);
        }

        /// <summary>
        /// Parameter names are trimmed and matched case-sensitively.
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
        /// The units that are taken off the shipment; the page fills it with the units switched off.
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
        /// False after a unit ID lookup found a unit that exists but is not on the chosen shipment.
        /// </summary>
        bool unitBelongsToThisShipment = true;
        public bool UnitBelongsToThisShipment
        {
            get { return unitBelongsToThisShipment; }
            set { SetProperty(ref unitBelongsToThisShipment, value, "UnitBelongsToThisShipment"); }
        }

        ICommand loadStorageUntisCommand;

        /// <summary>
        /// Loads the shipments, zones and batches that the pickers offer, then the units of the
        /// chosen shipment.
        /// </summary>
        public ICommand LoadStorageUntisCommand =>
            loadStorageUntisCommand ?? (loadStorageUntisCommand = new Command<bool>(async (bool force) => await ExecuteLoadStorageUntisAsync(force)));

        async Task ExecuteLoadStorageUntisAsync(bool force = false)
        {
            try
            {
                IsBusy = true;

                await PopulateShippingIDsAsync(force);

                if (Zones.Count <= 0)
                    Zones.ReplaceRange(await StoreManager.ZoneStore.GetItemsForSiteAsync(Globals.user.HZ_Site));

                if (Batches.Count <= 0)
                    Batches.ReplaceRange(await StoreManager.Batch_InfoStore.GetBatchesForSite(Globals.user.HZ_Site, true, force));

                await LoadStorageUnitsAsync(force);
            }
            finally
            {
                IsBusy = false;
            }
        }

        /// <summary>
        /// One load of the shipments is shared by every caller: both tabs and the list load start
        /// together, and a second load would fill the list with new objects that the chosen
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
        /// Lists the units of the chosen shipment that match the filter; force pulls the units from
        /// the server first.
        /// </summary>
        public async Task ExecutePopulateStorageUnitsAsync(bool force = false)
        {
            try
            {
                IsBusy = true;
                await LoadStorageUnitsAsync(force);
            }
            finally
            {
                IsBusy = false;
            }
        }

        /// <summary>
        /// Narrows the list to the units of the chosen shipment that match the filter.
        /// </summary>
        public async Task ExecuteFilterStorageUnitsAsync(bool force = false)
        {
            try
            {
                IsBusy = true;
                await LoadStorageUnitsAsync(force);
            }
            finally
            {
                IsBusy = false;
            }
        }

        /// <summary>
        /// Lists the shipment's units matching Filter by batch (0), unit ID (1) or zone (2), all of
        /// them when Filter is empty, each switched on. When nothing matches, NoSessionsFound is
        /// set, except that a unit ID that exists off this shipment clears UnitBelongsToThisShipment
        /// instead.
        /// </summary>
        async Task LoadStorageUnitsAsync(bool force)
        {
            NoSessionsFound = false;
            UnitBelongsToThisShipment = true;

            List<HZP_Storage_Units> units = new List<HZP_Storage_Units>();

            if (ShippingIDsObject != null)
                units = (await StoreManager.StorageUnitStore.GetStorageUnitsByShipment(force, ShippingIDsObject.HZ_ShippingID, false)).ToList();

            if (!string.IsNullOrWhiteSpace(Filter))
            {
                string filter = Filter.ToUpper().Trim();

                if (FilterBy == 0)
                    units = units.Where(u => u.HZ_LotNumber != null && u.HZ_LotNumber.ToUpper().Trim() == filter).ToList();
                else if (FilterBy == 1)
                    units = units.Where(u => u.HZ_Unit.ToUpper().Trim() == filter).ToList();
                else if (FilterBy == 2)
                    units = units.Where(u => u.HZ_Zone != null && u.HZ_Zone.ToUpper().Trim() == filter).ToList();

                if (units.Count == 0)
                {
                    if (FilterBy == 1 && (await StoreManager.StorageUnitStore.GetStorageUnitsByUnit(force, Filter)).Any())
                        UnitBelongsToThisShipment = false;
                    else
                        NoSessionsFound = true;
                }
            }

            StorageUnits.ReplaceRange(await getStorage_Xref_Waste(units));
            SortUnits();
        }

        /// <summary>
        /// The units as list rows, each with the description of its last waste for the grouping.
        /// The rows keep the unit's site and shipment, which the removal records in the history.
        /// </summary>
        async Task<List<Storage_Xref_Waste>> getStorage_Xref_Waste(List<HZP_Storage_Units> units)
        {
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
                        IsMoving = true
                    }).ToList();
        }

        /// <summary>
        /// Groups the listed units by waste, for the list and its copy.
        /// </summary>
        public void SortUnits()
        {
            StorageUnitsGrouped.ReplaceRange(StorageUnits.FilterAndGroupByWaste());
            StorageUnitsGroupedCopy.ReplaceRange(StorageUnits.FilterAndGroupByWaste());
        }

        /// <summary>
        /// Takes ShipmentUnits off the chosen shipment for the signed-in user. The business library
        /// returns one message per unit that failed and a closing summary.
        /// </summary>
        public async Task<List<Msg_Action>> MoveUnits()
        {
            RemoveUnitsFromShipment removeUnits = new RemoveUnitsFromShipment();
            return await removeUnits.removeUnitsFromShipment(shipmentObject, Globals.user);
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
