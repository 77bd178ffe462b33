/*
 * Receives containers that arrived from another site on an intersite shipment, then accepts or
 * rejects them. Shipments, disposal routes, zones, waste profiles and units of measure load from
 * StoreManager stores into bindable lists. Most per-container state lives in
 * oIntersiteWasteAcceptance, and the properties below wrap it and raise change notifications.
 * setShipmentByContainersShippingID, setWasteAndUOMUsingContainersLastWaste and
 * calculateCurrentWeightVolumeInContainer all read unitObject, so setUnitByUnitID must run first.
 * addContainerToListOfContainers then fills listUnitObjects, which acceptSpecifiedUnits or
 * rejectSpecifiedUnits work through. After that come resetValuesForNextContainer and SyncUpdates.
 */
using System;
using System.Collections.Generic;
using HazMat.DataObjects;
using MvvmHelpers;
using Xamarin.Forms;
using System.Threading.Tasks;
using HazMat.Utils.Helpers;
using HazMatDLL;
using System.Linq;

namespace HazMat.Clients.Portable
{
    public class IntersiteWasteAcceptanceViewModel : ViewModelBase
    {
        /// <summary>
        /// Bindable pick lists. Each Populate method loads its list only while the list is empty,
        /// so a list must be cleared to reload it. Zones is the exception: it is cleared and
        /// rebuilt whenever the disposal route changes.
        /// </summary>
        public ObservableRangeCollection<HZP_ShippingIDs> Shipments { get; } = new ObservableRangeCollection<HZP_ShippingIDs>();
        public ObservableRangeCollection<HZP_Zone> Zones { get; } = new ObservableRangeCollection<HZP_Zone>();
        public ObservableRangeCollection<HZP_Disposal_Route_Header> DisposalRouteHeaders { get; } = new ObservableRangeCollection<HZP_Disposal_Route_Header>();
        public ObservableRangeCollection<HZP_Waste_Master> WasteProfiles { get; } = new ObservableRangeCollection<HZP_Waste_Master>();
        public ObservableRangeCollection<HZT_UOM_Types> UOMs { get; } = new ObservableRangeCollection<HZT_UOM_Types>();

        /// <summary>
        /// Holds the state of the acceptance in progress: shipment, container, zone, waste
        /// profiles, units of measure and weights. The view-model properties read and write through
        /// to it.
        /// </summary>
        public IntersiteWasteAcceptanceObject oIntersiteWasteAcceptance;
        bool forceRefresh;
        /// <summary>
        /// Read by acceptSpecifiedUnits to decide whether a changed waste profile is remembered in
        /// WasteProfilesToAlter. resetValuesForNextContainer sets it back to false after each
        /// container.
        /// </summary>
        public bool saveTheNewWasteProfileToBeUsedGoingForward;
        /// <summary>
        /// Set to true as soon as a container is added to the list of containers to process.
        /// </summary>
        public bool warnIfAllContainersHaveNotBeenProcessedForCurrentShipment;
        /// <summary>
        /// Shared scratch text, overwritten by the label getter and by every alert and history
        /// message built below.
        /// </summary>
        string msg = "";
        /// <summary>
        /// Result of the most recent HazMatDLL call made during acceptance. It is checked with
        /// IsValid right after each call.
        /// </summary>
        cRetval cRV;

        /// <summary>
        /// Maps a container's current waste code to the replacement code the user chose to keep
        /// using for the rest of the session. acceptSpecifiedUnits writes it and
        /// addContainerToListOfContainers reads it. Example: after W1 is changed to W2 with the
        /// save flag on, the next container whose profile is W1 is offered W2 as its new profile.
        /// </summary>
        public Dictionary<string, string> WasteProfilesToAlter = new Dictionary<string, string>();

        /// <summary>
        /// Unit IDs appended only after a container has passed every step of acceptance or
        /// rejection. A container that fails partway is not added.
        /// </summary>
        public List<String> listContainersAcceptedThisSession { get; set; } = new List<String>();
        public List<String> listContainersRejectedThisSession { get; set; } = new List<String>();

        HZP_ShippingIDs _currentShipmentObject;
        bool _isVisible_XofYContainers;

        string _currentWasteProfileText = "";


        /// <summary>
        /// The state object is created before SetParams runs, because SetParams writes the display
        /// and edit flags onto it.
        /// </summary>
        public IntersiteWasteAcceptanceViewModel(INavigation navigation, List<HZP_MobileMenusAppletDetails> appParams) : base(navigation)
        {
            oIntersiteWasteAcceptance = new IntersiteWasteAcceptanceObject();

            SetParams(appParams);
        }
        /// <summary>
        /// The store call returns the intersite shipments that have been shipped but not yet
        /// received. The method is async void, so callers cannot await it; the list fills later and
        /// the screen updates through the collection's change events.
        /// </summary>
        public async void PopulateShipments()
        {
            if (this.Shipments.Count <= 0)
            {
                this.Shipments.ReplaceRange(await StoreManager.ShippingIDsStore.GetShippedInterSitesNotYetReceived(forceRefresh));
            }
        }
        /// <summary>
        /// The target zone and the zone list are cleared first, so a zone picked under the previous
        /// route never remains selected. With no route selected the list stays empty.
        /// </summary>
        public async void PopulateZonesForDisposalRoute()
        {

            targetZoneObject = null;
            Zones.Clear();

            if (disposalRouteObject == null)
            {
                return;
            }

            var zones = await StoreManager.ZoneStore.GetItemsAsync();

            var disposalRouteZones = await StoreManager.Disposal_Route_DetailStore.GetForDisposalRouteID(disposalRouteObject.HZ_RouteID);

            // A group join on the composite key (site, zone). Anonymous types compare by value, so
            // a zone matches a route detail row only when both fields are equal.
            var result = from zone in zones
                         join zdrd in disposalRouteZones on
                             new { zone.HZ_Site, zone.HZ_Zone }
                         equals
                             new { zdrd.HZ_Site, zdrd.HZ_Zone }
                         into j
                         select new { zone, j };

            // Flattening the groups drops zones that have no detail row for the route. A zone
            // appears once for each matching detail row, so a zone with two matching rows is
            // listed twice.
            var filteredResult = result.SelectMany(x => x.j, (b, sub) => b.zone);


            this.Zones.ReplaceRange(filteredResult);
        }
        public async void PopulateDisposalRouteHeaders()
        {
            if (this.DisposalRouteHeaders.Count <= 0)
            {
                this.DisposalRouteHeaders.ReplaceRange(await StoreManager.Disposal_Route_HeaderStore.GetItemsAsync(this.forceRefresh));
            }
        }
        public async void PopulateWasteProfiles()
        {
            if (this.WasteProfiles.Count <= 0)
            {
                this.WasteProfiles.ReplaceRange(await StoreManager.WasteMasterStore.GetItemsAsync(forceRefresh));
            }
        }
        public async void PopulateUOMs()
        {
            if (this.UOMs.Count <= 0)
            {
                this.UOMs.ReplaceRange(await StoreManager.UOMTypeStore.GetItemsAsync(this.forceRefresh));
            }
        }
        /// <summary>
        /// Reads the applet parameters into the state object's flags. A flag is true only when its
        /// value, trimmed and upper-cased, equals YES, so "yes " gives true and "Y" gives false.
        /// Parameter names that are not recognised are ignored.
        /// </summary>
        void SetParams(List<HZP_MobileMenusAppletDetails> appParams)
        {
            foreach (HZP_MobileMenusAppletDetails p in appParams)
            {

                switch (p.HZ_ParamName.Trim())
                {
                    case "Display_DisposalRoute":
                        oIntersiteWasteAcceptance.PARAM_display_DisposalRoute = (p.HZ_ParamValue.ToUpper().Trim() == "YES");
                        break;
                    case "AllowEdit_DisposalRoute":
                        oIntersiteWasteAcceptance.PARAM_allowEdit_DisposalRoute = (p.HZ_ParamValue.ToUpper().Trim() == "YES");
                        break;
                    default:
                        break;
                }
            }
        }
        /// <summary>
        /// Finds the loaded shipment whose ID equals the scanned container's HZ_Shippingid,
        /// ignoring case and surrounding spaces. It returns false when no shipments are loaded, no
        /// container is set, or nothing matches. On a match, assigning shipmentObject also starts
        /// the container recount.
        /// </summary>
        public async Task<bool> setShipmentByContainersShippingID(String unitID)
        {
            if (this.Shipments.Count == 0 || this.unitObject == null)
            {
                return false;
            }

            this.shipmentObject = (this.Shipments.Where(s => s.HZ_ShippingID.ToUpper().Trim() == this.unitObject.HZ_Shippingid.ToUpper().Trim())).FirstOrDefault();

            if (this.shipmentObject == null)
            {
                return false;
            }
            else
            {
                return true;
            }
        }
        /// <summary>
        /// If Zones is empty, every zone is loaded, not only those on the disposal route. Stored
        /// zone names are trimmed and upper-cased, but the argument is only upper-cased, so callers
        /// should pass it without surrounding spaces.
        /// </summary>
        public async Task<bool> setTargetZoneByString(string zone)
        {
            if (this.Zones.Count <= 0)
            {
                this.Zones.ReplaceRange(await StoreManager.ZoneStore.GetItemsAsync());
            }

            this.targetZoneObject = (this.Zones.Where(z => z.HZ_Zone.ToUpper().Trim() == zone.ToUpper())).FirstOrDefault();

            if (this.targetZoneObject == null)
            {
                return false;
            }
            else
            {
                return true;
            }
        }

        /// <summary>
        /// acceptSpecifiedUnits reads HZ_Zone from this value as the container's new zone, so it
        /// has to be set before acceptance. Change notification is raised only when a different
        /// object is assigned.
        /// </summary>
        public HZP_Zone targetZoneObject
        {
            get { return oIntersiteWasteAcceptance.targetZoneObject; }
            set
            {
                if (oIntersiteWasteAcceptance.targetZoneObject != value)
                {
                    oIntersiteWasteAcceptance.targetZoneObject = value;
                    OnPropertyChanged("targetZoneObject");
                }
            }
        }
        public HZP_ShippingIDs currentShipmentObject
        {
            get { return _currentShipmentObject; }
            set
            {
                if (_currentShipmentObject != value)
                {
                    _currentShipmentObject = value;
                }
            }
        }
        /// <summary>
        /// Changing the shipment shows or hides the X-of-Y label and starts a recount. The recount
        /// is not awaited, so NumberOfContainersOnShipment and its label update when the store call
        /// completes.
        /// </summary>
        public HZP_ShippingIDs shipmentObject
        {
            get { return oIntersiteWasteAcceptance.shipmentObject; }
            set
            {
                if (oIntersiteWasteAcceptance.shipmentObject != value)
                {
                    oIntersiteWasteAcceptance.shipmentObject = value;

                    isVisible_XofYContainers = (oIntersiteWasteAcceptance.shipmentObject != null);

                    countContainersOnShipment();

                    OnPropertyChanged("shipmentObject");
                }
            }
        }
        /// <summary>
        /// Raises a change notification on every assignment, even when the value is the same.
        /// </summary>
        public bool isVisible_XofYContainers
        {
            get { return _isVisible_XofYContainers; }
            set
            {
                _isVisible_XofYContainers = value;
                OnPropertyChanged("isVisible_XofYContainers");
            }
        }
        /// <summary>
        /// Counts the storage units the store returns for the current shipment and stores the count
        /// in NumberOfContainersOnShipment. The count is 0 when no shipment is set or the store
        /// returns null. The result is cast to List, so the store must return that concrete type.
        /// Accept and reject clear each unit's HZ_Shippingid before calling this, and they treat a
        /// count of 0 as the shipment being finished.
        /// </summary>
        async Task<int> countContainersOnShipment()
        {
            int localCount = 0;

            if (oIntersiteWasteAcceptance.shipmentObject != null)
            {
                List<HZP_Storage_Units> li = (List<HZP_Storage_Units>)await StoreManager.StorageUnitStore.GetStorageUnitsByShipment(forceRefresh, oIntersiteWasteAcceptance.shipmentObject.HZ_ShippingID, true);

                if (li != null)
                {
                    localCount = li.Count();
                }
            }

            this.NumberOfContainersOnShipment = localCount;

            return localCount;
        }
        /// <summary>
        /// Raises the change for text_Container_X_Of_Y, the label computed from this value, rather
        /// than for its own name, and only when the count actually changes.
        /// </summary>
        public int NumberOfContainersOnShipment
        {
            get { return _NumberOfContainersOnShipment; }
            set
            {
                if (_NumberOfContainersOnShipment != value)
                {
                    _NumberOfContainersOnShipment = value;

                    OnPropertyChanged("text_Container_X_Of_Y");

                }
            }
        }
        /// <summary>
        /// Set to the list count by addContainerToListOfContainers and back to 0 by
        /// resetValuesForNextContainer.
        /// </summary>
        public int NumberOfContainersSpecified
        {
            get { return _NumberOfContainersSpecified; }
            set
            {
                if (_NumberOfContainersSpecified != value)
                {
                    _NumberOfContainersSpecified = value;

                    OnPropertyChanged("text_Container_X_Of_Y");

                }
            }
        }
        int _NumberOfContainersOnShipment;
        int _NumberOfContainersSpecified;

        /// <summary>
        /// Computed on every read from NumberOfContainersOnShipment. For example, a count of 3
        /// gives "(3) Container(s) remaining on the Shipment". It also overwrites the shared msg
        /// field.
        /// </summary>
        public string text_Container_X_Of_Y
        {
            get
            {
                msg = "({0}) Container(s) remaining on the Shipment";

                return string.Format(msg, NumberOfContainersOnShipment.ToString());
            }
        }
        /// <summary>
        /// Selecting a different route reloads Zones filtered to that route and clears the target
        /// zone.
        /// </summary>
        public HZP_Disposal_Route_Header disposalRouteObject
        {
            get { return oIntersiteWasteAcceptance.disposalRouteObject; }
            set
            {
                if (oIntersiteWasteAcceptance.disposalRouteObject != value)
                {
                    oIntersiteWasteAcceptance.disposalRouteObject = value;
                    OnPropertyChanged("disposalRouteObject");

                    PopulateZonesForDisposalRoute();
                }
            }
        }
        public string unitID
        {
            get { return oIntersiteWasteAcceptance.unitID; }
            set
            {
                if (oIntersiteWasteAcceptance.unitID != value)
                {
                    oIntersiteWasteAcceptance.unitID = value;
                    OnPropertyChanged("unitID");
                }
            }
        }
        /// <summary>
        /// Stored without raising a change notification. The container lookups, the recount and the
        /// list building all read this value.
        /// </summary>
        public HZP_Storage_Units unitObject
        {
            get { return oIntersiteWasteAcceptance.unitObject; }
            set
            {
                if (oIntersiteWasteAcceptance.unitObject != value)
                {
                    oIntersiteWasteAcceptance.unitObject = value;
                }
            }
        }
        /// <summary>
        /// The containers that acceptSpecifiedUnits and rejectSpecifiedUnits loop over.
        /// addContainerToListOfContainers clears it and adds the current container, so afterwards
        /// it holds exactly one entry.
        /// </summary>
        public List<HZP_Storage_Units> listUnitObjects
        {
            get { return oIntersiteWasteAcceptance.listUnitObjects; }
            set
            {
                oIntersiteWasteAcceptance.listUnitObjects = value;
            }
        }
        /// <summary>
        /// Replaced when either the new or the stored value is null. Otherwise it is replaced only
        /// when the waste codes differ after trimming and upper-casing. Example: with "w1 " stored,
        /// assigning a profile whose code is "W1" keeps the stored object. No change notification
        /// is raised.
        /// </summary>
        public HZP_Waste_Master currentWasteProfileObject
        {
            get { return oIntersiteWasteAcceptance.currentWasteProfileObject; }
            set
            {

                if (value == null || oIntersiteWasteAcceptance.currentWasteProfileObject == null)
                {
                    oIntersiteWasteAcceptance.currentWasteProfileObject = value;
                }
                else
                {
                    if (oIntersiteWasteAcceptance.currentWasteProfileObject.HZ_Waste.ToUpper().Trim() != value.HZ_Waste.ToUpper().Trim())
                    {
                        oIntersiteWasteAcceptance.currentWasteProfileObject = value;
                    }
                }
            }

        }
        /// <summary>
        /// The profile the container will carry after acceptance. If its code differs from
        /// currentWasteProfileObject, the container and its tracked items are reclassified.
        /// </summary>
        public HZP_Waste_Master newWasteProfileObject
        {
            get { return oIntersiteWasteAcceptance.newWasteProfileObject; }
            set
            {
                if (oIntersiteWasteAcceptance.newWasteProfileObject != value)
                {
                    oIntersiteWasteAcceptance.newWasteProfileObject = value;
                    OnPropertyChanged("newWasteProfileObject");
                }
            }

        }
        /// <summary>
        /// The unit of measure taken from the container's current waste profile. Comparing it with
        /// newUOMObject during acceptance decides whether the weight/volume is adjusted.
        /// </summary>
        public HZT_UOM_Types currentUOMObject
        {
            get { return oIntersiteWasteAcceptance.currentUOMObject; }
            set
            {
                if (oIntersiteWasteAcceptance.currentUOMObject != value)
                {
                    oIntersiteWasteAcceptance.currentUOMObject = value;
                }
            }

        }
        public HZT_UOM_Types newUOMObject
        {
            get { return oIntersiteWasteAcceptance.newUOMObject; }
            set
            {
                if (oIntersiteWasteAcceptance.newUOMObject != value)
                {
                    oIntersiteWasteAcceptance.newUOMObject = value;
                    OnPropertyChanged("newUOMObject");
                }
            }

        }
        /// <summary>
        /// A negative stored value reads as 0 and null reads as null, because a null compared with
        /// 0 is false. Example: a stored value of -2 reads as 0. The setter stores the value as
        /// given.
        /// </summary>
        public decimal? currentWeightVolume
        {
            get
            {
                if (oIntersiteWasteAcceptance.currentWeightVolume < 0)
                {
                    return 0;
                }
                else
                {
                    return oIntersiteWasteAcceptance.currentWeightVolume;
                }
            }
            set
            {
                if (oIntersiteWasteAcceptance.currentWeightVolume != value)
                {
                    oIntersiteWasteAcceptance.currentWeightVolume = value;
                }
            }
        }
        /// <summary>
        /// Reads are clamped at 0 in the same way. acceptSpecifiedUnits uses the raw value on the
        /// state object, not this getter.
        /// </summary>
        public decimal newWeightVolume
        {
            get
            {
                if (oIntersiteWasteAcceptance.newWeightVolume < 0)
                {
                    return 0;
                }
                else
                {
                    return oIntersiteWasteAcceptance.newWeightVolume;
                }
            }
            set
            {
                if (oIntersiteWasteAcceptance.newWeightVolume != value)
                {
                    oIntersiteWasteAcceptance.newWeightVolume = value;
                    OnPropertyChanged("newWeightVolume");
                }
            }
        }
        /// <summary>
        /// Set by addContainerToListOfContainers to the current profile's ValueDescription, or to
        /// an empty string when no profile is known.
        /// </summary>
        public string currentWasteProfileText
        {
            get { return _currentWasteProfileText; }
            set
            {
                _currentWasteProfileText = value;
                OnPropertyChanged("currentWasteProfileText");
            }
        }
        /// <summary>
        /// resetValuesForNextContainer sets this back to true before each new container.
        /// </summary>
        public bool allContainersAreTheSameWaste
        {
            get { return oIntersiteWasteAcceptance.allContainersAreTheSameWaste; }
            set
            {
                oIntersiteWasteAcceptance.allContainersAreTheSameWaste = value;

                OnPropertyChanged("allContainersAreTheSameWaste");
            }
        }

        /// <summary>
        /// Chooses the proposed new waste profile. If WasteProfilesToAlter has an entry for the
        /// current code, the replacement profile is looked up by code from the store. Otherwise the
        /// current profile is proposed unchanged. Example: with the mapping W1→W2 and a current
        /// profile of W1, newWasteProfileObject becomes the W2 record. The method then makes the
        /// current container the only entry in the list. It always returns true.
        /// </summary>
        public async Task<bool> addContainerToListOfContainers()
        {
            warnIfAllContainersHaveNotBeenProcessedForCurrentShipment = true;

             if (currentWasteProfileObject == null)
            {
                this.currentWasteProfileText = "";
            }
            else
            {
                this.currentWasteProfileText = currentWasteProfileObject.ValueDescription;


                if (this.WasteProfilesToAlter.ContainsKey(currentWasteProfileObject.HZ_Waste))
                {
                    string valueToFind;
                    if (this.WasteProfilesToAlter.TryGetValue(currentWasteProfileObject.HZ_Waste, out valueToFind))
                    {
                        this.newWasteProfileObject = await StoreManager.WasteMasterStore.GetItemByWasteCode(valueToFind);
                    }
                    else
                    {
                        this.newWasteProfileObject = currentWasteProfileObject;
                    }
                }
                else
                {
                    this.newWasteProfileObject = currentWasteProfileObject;

                }
            }

            this.listUnitObjects.Clear();
            this.listUnitObjects.Add(unitObject);

            this.NumberOfContainersSpecified = this.listUnitObjects.Count();

            return true;
        }

        /// <summary>
        /// Loads the container for a scanned unit ID and stores it in unitObject, returning whether
        /// one was found. It differs from unitHasBeenAccepted only in passing true instead of false
        /// as the last store argument.
        /// </summary>
        public async Task<bool> setUnitByUnitID(String unitID)
        {
            this.unitObject = ((List<HZP_Storage_Units>)await StoreManager.StorageUnitStore.GetStorageUnitsByUnit(false, unitID, true)).FirstOrDefault();

            if (this.unitObject == null)
            {
                return false;
            }
            else
            {
                return true;
            }
        }
        /// <summary>
        /// Returns true when the store returns any unit for this ID with false as the last
        /// argument.
        /// </summary>
        public async Task<bool> unitHasBeenAccepted(String unitID)
        {
            HZP_Storage_Units unit = ((List<HZP_Storage_Units>)await StoreManager.StorageUnitStore.GetStorageUnitsByUnit(false, unitID, false)).FirstOrDefault();

            if (unit == null)
            {
                return false;
            }
            else
            {
                return true;
            }
        }
        /// <summary>
        /// Returns true when any rejection record exists for the unit ID.
        /// </summary>
        public async Task<bool> unitHasBeenRejected(String unitID)
        {
            HZP_Storage_Unit_Rejected unit = ((List<HZP_Storage_Unit_Rejected>)await StoreManager.StorageUnitRejectedStore.GetRejectedUnitsByUnitID(false, unitID)).FirstOrDefault();

            if (unit == null)
            {
                return false;
            }
            else
            {
                return true;
            }
        }
        /// <summary>
        /// Uses an exact, case-sensitive match on HZ_Unit. A null list means nothing has been
        /// specified yet.
        /// </summary>
        public bool unitHasBeenSpecifiedAlready(String unitID)
        {
            if (this.listUnitObjects == null)
            {
                return false;
            }

            return (this.listUnitObjects.Any(pu => pu.HZ_Unit == unitID));
        }
        /// <summary>
        /// Chains lookups: the container's HZ_LastWaste selects a profile from WasteProfiles, and
        /// that profile's HZ_UOM selects an entry from UOMs. Both matches ignore case and
        /// surrounding spaces. WasteProfiles and UOMs must already be populated, otherwise both
        /// results are null. newUOMObject starts equal to the current unit, so by default no unit
        /// change is made. It always returns true.
        /// </summary>
        public async Task<bool> setWasteAndUOMUsingContainersLastWaste()
        {
            if (this.unitObject == null || String.IsNullOrWhiteSpace(this.unitObject.HZ_LastWaste))
            {
                this.currentWasteProfileObject = null;
            }
            else
            {
                this.currentWasteProfileObject = (this.WasteProfiles.Where(w => w.HZ_Waste.ToUpper().Trim() == this.unitObject.HZ_LastWaste.ToUpper().Trim())).FirstOrDefault();
            }

            if (this.currentWasteProfileObject == null)
            {
                this.currentUOMObject = null;
            }
            else
            {
                this.currentUOMObject = (this.UOMs.Where(u => u.HZ_UOM.ToUpper().Trim() == this.currentWasteProfileObject.HZ_UOM.ToUpper().Trim())).FirstOrDefault();
            }

            this.newUOMObject = this.currentUOMObject;

            return true;
        }
        /// <summary>
        /// Sums HZ_Qty over the container's tracked items, so unitObject must be set.
        /// newWeightVolume starts equal to the current total, which means acceptance skips the
        /// weight adjustment unless the user changes it.
        /// </summary>
        public async Task<bool> calculateCurrentWeightVolumeInContainer()
        {
            var trackedItems = await StoreManager.TrackingidStore.GetTrackingidsForStorageUnit(this.unitObject.HZ_Unit);

            this.currentWeightVolume = trackedItems.Sum(t => t.HZ_Qty);

            if (currentWeightVolume != null)
            {
                this.newWeightVolume = (decimal)currentWeightVolume;
            }
            else
            {
                this.newWeightVolume = 0;
            }

            return true;
        }

        /// <summary>
        /// For each listed container, clears its shipment link, clears the shipment fields on its
        /// tracked items, logs a Container_Rejected history row, and marks the shipment received
        /// once no containers remain on it. It returns the unit ID of the first container whose
        /// update fails, or null when all succeed. Containers processed before a failure keep their
        /// changes. A failed history insert only shows a warning and processing continues.
        /// </summary>
        public async Task<string> rejectSpecifiedUnits()
        {
            // One UTC timestamp is used for every container in this call, so the received date is
            // the same whichever container empties the shipment.
            DateTime rejectedDate = DateTime.UtcNow;

            foreach (HZP_Storage_Units unit in oIntersiteWasteAcceptance.listUnitObjects)
            {
                unit.HZ_Shippingid = null;
                unit.HZ_DateTimeShipped = null;

                if (!await StoreManager.StorageUnitStore.UpdateAsync(unit))
                {
                    msg = string.Format("There was an error updating the Container details for the Container ({0}).", unit.HZ_Unit);
                    await Globals.App.MainPage.DisplayAlert("", msg, Localize.GetString("Ok"));
                    return unit.HZ_Unit;
                }


                // The tracked items' shipment ID, dispatch date and shipped quantity are reset, so
                // the contents are detached from the shipment along with the container.
                var trackedItems = await StoreManager.TrackingidStore.GetTrackingidsForStorageUnit(unit.HZ_Unit, forceRefresh);


                foreach (HZP_TrackingID tr in trackedItems)
                {
                    tr.HZ_Shippingid = null;
                    tr.HZ_ShipDispDate = null;
                    tr.HZ_ShippedQty = 0;

                    if (!await StoreManager.TrackingidStore.UpdateAsync(tr))
                    {
                        msg = string.Format("There was an error updating the Tracked Item details for the Container ({0}).", unit.HZ_Unit);
                        await Globals.App.MainPage.DisplayAlert("", msg, Localize.GetString("Ok"));
                        return unit.HZ_Unit;
                    };
                }


                msg = string.Format("(Mobile App) (Rejected) Container ({0}) on Intersite Shipment ({1}).",unit.HZ_Unit, oIntersiteWasteAcceptance.shipmentObject.HZ_ShippingID);

                HZP_System_History trans = new HZP_System_History
                {
                    HZ_InstallationCode = Globals.user.HZ_InstallationCode,
                    HZ_ActivityCode = ((int)cEnums.eActivityCode.Container_Rejected).ToString(),
                    HZ_Comment = msg,
                    HZ_InUnit = unit.HZ_Unit,
                    HZ_Site = Globals.user.HZ_Site
                };

                if (!await StoreManager.SystemHistoryStore.InsertAsync(trans))
                {
                    msg = string.Format("WARNING - There was an error logging the [Container Rejected] event to the transaction history for the Container ({0}).", unit.HZ_Unit);
                    await Globals.App.MainPage.DisplayAlert("", msg, Localize.GetString("Ok"));
                }

                //Check if Shipment has any more Containers. If not, set the Shipment as Received
                if (await countContainersOnShipment() == 0)
                {
                    // Reached only when the recount is 0. The receiving user and time are then
                    // stamped on the shipment and saved.
                    shipmentObject.HZ_DateTimeReceived = rejectedDate;
                    shipmentObject.HZ_UserReceived = Globals.user.HZ_User;
                    shipmentObject.HZ_FullUserReceived = Globals.user.HZ_FullName;

                    if (!await StoreManager.ShippingIDsStore.UpdateAsync(shipmentObject))
                    {
                        msg = string.Format("There was an error setting the Shipment as complete after processing the Container ({0}).", unit.HZ_Unit);
                        await Globals.App.MainPage.DisplayAlert("", msg, Localize.GetString("Ok"));
                        return unit.HZ_Unit;
                    }
                }

                // Recorded only after the container and the shipment updates succeeded.
                this.listContainersRejectedThisSession.Add(unit.HZ_Unit);
            }

            return null;
        }

        /// <summary>
        /// For each listed container: updates the waste-code mapping, archives the container to
        /// history, moves it to the user's site and the target zone, optionally reclassifies its
        /// waste, resets its tracked items, adjusts its weight/volume if changed, logs a
        /// Container_Accepted history row, and marks the shipment received when none remain. It
        /// returns the failing unit ID or null. Audit logging failures only warn; update failures
        /// stop the loop.
        /// </summary>
        public async Task<string> acceptSpecifiedUnits()
        {
            DateTime acceptedDate = DateTime.UtcNow;

            foreach (HZP_Storage_Units unit in oIntersiteWasteAcceptance.listUnitObjects)
            {
                // When the new code matches the current one (ignoring case and spaces), any
                // remembered mapping is dropped. When they differ and the save flag is on, the
                // mapping is replaced; the Remove comes first so that Add does not throw on a
                // duplicate key. When they differ without the flag, an existing mapping is kept.
                if (this.currentWasteProfileObject.HZ_Waste.ToUpper().Trim() == this.newWasteProfileObject.HZ_Waste.ToUpper().Trim())
                {
                    this.WasteProfilesToAlter.Remove(this.currentWasteProfileObject.HZ_Waste);
                }
                else if (this.saveTheNewWasteProfileToBeUsedGoingForward)
                {
                    this.WasteProfilesToAlter.Remove(this.currentWasteProfileObject.HZ_Waste);
                    this.WasteProfilesToAlter.Add(this.currentWasteProfileObject.HZ_Waste, this.newWasteProfileObject.HZ_Waste);
                }

                // Archives the container and its tracked items by unit ID, using the
                // MoveToHistoryOnly actions, before any field is changed. An invalid result shows
                // its message and stops at this container.
                cRV = await cUnit.MoveUnitsAndContentsToHistoryAsync(cEnums.eArchiveMethod.ByUnitID, 
                    unit.HZ_Unit, 
                    cEnums.eArchiveAction_Units.MoveToHistoryOnly, 
                    cEnums.eArchiveAction_TrackedItems.MoveToHistoryOnly, 
                    false, 
                    false, 
                    true);
                
                if (!cRV.IsValid())
                {
                    await Globals.App.MainPage.DisplayAlert("", cRV.Message, Localize.GetString("Ok"));
                    return unit.HZ_Unit;
                }

                // The container now belongs to the receiving user's site and the chosen zone. Its
                // shipment, receipt comment and lot fields are cleared. targetZoneObject must be
                // non-null at this point.
                unit.HZ_Site = Globals.user.HZ_Site;
                unit.HZ_Zone = oIntersiteWasteAcceptance.targetZoneObject.HZ_Zone;
                unit.HZ_Shippingid = null;
                unit.HZ_DateTimeShipped = null;
                unit.HZ_ReceiptComment = null;
                unit.HZ_LotNumber = null;
                // The waste codes are compared with plain string inequality. Only when they differ
                // is the new code written to HZ_LastWaste.
                if (oIntersiteWasteAcceptance.currentWasteProfileObject.HZ_Waste != oIntersiteWasteAcceptance.newWasteProfileObject.HZ_Waste)
                {
                    unit.HZ_LastWaste = oIntersiteWasteAcceptance.newWasteProfileObject.HZ_Waste;
                }


                if (!await StoreManager.StorageUnitStore.UpdateAsync(unit))
                {
                    msg = string.Format("There was an error updating the Container details for the Container ({0}).", unit.HZ_Unit);
                    await Globals.App.MainPage.DisplayAlert("", msg, Localize.GetString("Ok"));
                    return unit.HZ_Unit;
                }

                // The reclassification is audited with both the old and new description and code.
                // If the audit call fails, a warning is shown and acceptance continues.
                if (oIntersiteWasteAcceptance.currentWasteProfileObject.HZ_Waste != oIntersiteWasteAcceptance.newWasteProfileObject.HZ_Waste)
                {
                    msg = string.Format("Waste Profile of Container ({0}) changed as part of Intersite Waste Acceptance. New Waste Profile = ({1} ({2})), Previous Waste Profile = ({3} ({4})).",
                                                                        unit.HZ_Unit,
                                                                        oIntersiteWasteAcceptance.newWasteProfileObject.HZ_Description,
                                                                        oIntersiteWasteAcceptance.newWasteProfileObject.HZ_Waste,
                                                                        oIntersiteWasteAcceptance.currentWasteProfileObject.HZ_Description,
                                                                        oIntersiteWasteAcceptance.currentWasteProfileObject.HZ_Waste);

                    cRV = await HazMatDLL.cAuditing.cSystemHistory.RecordStorageUnitReclassified(unit.HZ_Unit,
                                                                               oIntersiteWasteAcceptance.newWasteProfileObject.HZ_Waste,
                                                                               Globals.user.HZ_Site,
                                                                               msg);

                    if (!cRV.IsValid())
                    {
                        msg = string.Format("WARNING - There was an error logging the [Waste Re-Classified] event to the transaction history for the Container ({0}).", unit.HZ_Unit);

                        await Globals.App.MainPage.DisplayAlert("", msg, Localize.GetString("Ok"));
                    }

                }



                // Each tracked item is stripped of its shipment, route, cost and revenue fields.
                // It records the site it came from via the shipment's HZ_SiteShipped and is
                // stamped with the acceptance time as its received date.
                var trackedItems = await StoreManager.TrackingidStore.GetTrackingidsForStorageUnit(unit.HZ_Unit, forceRefresh);


                foreach (HZP_TrackingID tr in trackedItems)
                {
                    tr.HZ_Shippingid = null;
                    tr.HZ_PreviousSite = oIntersiteWasteAcceptance.shipmentObject.HZ_SiteShipped;
                    tr.HZ_InternalCost = 0;
                    tr.HZ_InterSiteTransitCost = 0;
                    tr.HZ_LaborCost = 0;
                    tr.HZ_DisposalRouteid = null;
                    tr.HZ_OverheadCost = 0;
                    tr.HZ_DisposalCost = 0;
                    tr.HZ_Revenue = 0;
                    tr.HZ_RevenuePerUOM = 0;
                    tr.HZ_ReceiptComment = null;
                    tr.HZ_ShipDispDate = null;
                    tr.HZ_ShippedQty = 0;
                    tr.HZ_CurrentDateReceived = acceptedDate;


                    tr.HZ_LotNumber = null;

                    // Uses the same code comparison as the container, so the tracked items follow
                    // the container's reclassification.
                    if (oIntersiteWasteAcceptance.currentWasteProfileObject.HZ_Waste != oIntersiteWasteAcceptance.newWasteProfileObject.HZ_Waste)
                    {
                        tr.HZ_Waste = oIntersiteWasteAcceptance.newWasteProfileObject.HZ_Waste;
                    }

                    if (!await StoreManager.TrackingidStore.UpdateAsync(tr))
                    {
                        msg = string.Format("There was an error updating the Tracked Item details for the Container ({0}).", unit.HZ_Unit);
                        await Globals.App.MainPage.DisplayAlert("", msg, Localize.GetString("Ok"));
                        return unit.HZ_Unit;
                    };
                }



                // Adjusts when the unit codes differ (a null on either side is compared
                // null-safely), or when a current total exists and differs from the new one.
                // Example: current 10 kg, new 10 kg gives no adjustment; 10 to 12 adjusts. A null
                // current total triggers an adjustment only through a change of unit.
                if (oIntersiteWasteAcceptance.currentUOMObject?.HZ_UOM != oIntersiteWasteAcceptance.newUOMObject?.HZ_UOM
                    || (oIntersiteWasteAcceptance.currentWeightVolume.HasValue && oIntersiteWasteAcceptance.currentWeightVolume.Value != oIntersiteWasteAcceptance.newWeightVolume))
                {
                    bool skipUnitWeightVolumeUpdate = false;

                    // Overwrites the container's weight/volume with the new total and unit. An
                    // invalid result shows its message and stops at this container.
                    cRV = await cUnit.AdjustUnitsWeightVolume_Quantified_Overwrite_Proportionally(unit.HZ_Unit,
                                                                            oIntersiteWasteAcceptance.newWeightVolume,
                                                                            oIntersiteWasteAcceptance.newUOMObject?.HZ_UOM,
                                                                            skipUnitWeightVolumeUpdate);

                    if (!cRV.IsValid())
                    {
                        await Globals.App.MainPage.DisplayAlert("", cRV.Message, Localize.GetString("Ok"));
                        return unit.HZ_Unit;
                    }


                    // The audit text records the new and previous weight/volume and units. A
                    // failed audit only shows a warning.
                    msg = string.Format("Weight/Volume of Container ({0}) adjusted as part of Intersite Waste Acceptance. New Weight/Volume = ({1} {2}), Previous Weight/Volume = ({3} {4}).",
                                                                        unit.HZ_Unit,
                                                                        oIntersiteWasteAcceptance.newWeightVolume.ToString(),
                                                                        oIntersiteWasteAcceptance.newUOMObject?.HZ_UOM,
                                                                        oIntersiteWasteAcceptance.currentWeightVolume.ToString(),
                                                                        oIntersiteWasteAcceptance.currentUOMObject?.HZ_UOM);

                    cRV = await HazMatDLL.cAuditing.cSystemHistory.RecordStorageUnitQuantified(unit.HZ_Unit,
                                                                             Globals.user.HZ_Site,
                                                                             oIntersiteWasteAcceptance.newWeightVolume,
                                                                             oIntersiteWasteAcceptance.newUOMObject?.HZ_UOM,
                                                                             msg);

                    if (!cRV.IsValid())
                    {
                        msg = string.Format("WARNING - There was an error logging the [Container Weight/Volume Adjusted] event to the transaction history for the Container ({0}).", unit.HZ_Unit);

                        await Globals.App.MainPage.DisplayAlert("", msg, Localize.GetString("Ok"));
                    }

                }

                // Written for every accepted container, whether or not its waste or weight
                // changed.
                msg = string.Format("(Mobile App) (Accepted) Container ({0}) on Intersite Shipment ({1}).", unit.HZ_Unit, oIntersiteWasteAcceptance.shipmentObject.HZ_ShippingID);

                HZP_System_History trans = new HZP_System_History
                {
                    HZ_InstallationCode = Globals.user.HZ_InstallationCode,
                    HZ_ActivityCode = ((int)cEnums.eActivityCode.Container_Accepted).ToString(),
                    HZ_Comment = msg,
                    HZ_InUnit = unit.HZ_Unit,
                    HZ_Site = Globals.user.HZ_Site
                };

                if (!await StoreManager.SystemHistoryStore.InsertAsync(trans))
                {
                    msg = string.Format("WARNING - There was an error logging the [Container Accepted] event to the transaction history for the Container ({0}).", unit.HZ_Unit);
                    await Globals.App.MainPage.DisplayAlert("", msg, Localize.GetString("Ok"));
                }

                //Check if Shipment has any more Containers. If not, set the Shipment as Received
                if (await countContainersOnShipment() == 0)
                {
                    // Reached only when the recount is 0. The shipment is then stamped as received
                    // with the shared acceptance time and saved.
                    shipmentObject.HZ_DateTimeReceived = acceptedDate;
                    shipmentObject.HZ_UserReceived = Globals.user.HZ_User;
                    shipmentObject.HZ_FullUserReceived = Globals.user.HZ_FullName;

                    if (!await StoreManager.ShippingIDsStore.UpdateAsync(shipmentObject))
                    {
                        msg = string.Format("There was an error setting the Shipment as complete after processing the Container ({0}).", unit.HZ_Unit);
                        await Globals.App.MainPage.DisplayAlert("", msg, Localize.GetString("Ok"));
                        return unit.HZ_Unit;
                    }
                }

                //Add it to the list of containers already accepted this session so you can undo the work you've just done
                this.listContainersAcceptedThisSession.Add(unit.HZ_Unit);
            }

            // Null signals that every listed container was accepted.
            return null;
        }

        /// <summary>
        /// Prepares for the next scan: empties the list, restores the default flags, zeroes the
        /// specified count and starts a recount without awaiting it.
        /// </summary>
        public void resetValuesForNextContainer()
        {
            this.listUnitObjects.Clear();
            this.allContainersAreTheSameWaste = true;
            this.saveTheNewWasteProfileToBeUsedGoingForward = false;
            this.NumberOfContainersSpecified = 0;
            this.countContainersOnShipment();
        }

        /// <summary>
        /// Runs only when auto-sync after a transaction is enabled, and then on a non-cellular
        /// connection, or on cellular when that is allowed. The stores are synced one at a time in
        /// the order listed.
        /// </summary>
        public async void SyncUpdates()
        {
            IConnection connectionService = DependencyService.Get<IConnection>();


            if (Globals.AutoSyncAfterTrans_YN == "Y")
            {
                if ((Globals.AllowSyncOnCellular_YN == "Y" && connectionService.ActiveConnectionType() == ConnectionTypes.Cellular) || (connectionService.ActiveConnectionType() != ConnectionTypes.Cellular))
                {
                    await StoreManager.Client_NextIDsStore.SyncAsync();
                    await StoreManager.StorageUnitStore.SyncAsync();
                    await StoreManager.StorageUnitHistoryStore.SyncAsync();
                    await StoreManager.ShippingIDsStore.SyncAsync();
                    await StoreManager.TrackingidStore.SyncAsync();
                    await StoreManager.SystemHistoryStore.SyncAsync();
                }
            }
        }





    }
}
