/*
 * Resolves a tracking ID into one flattened storage-and-waste record and tells the bindings to
 * refresh. The method looks the ID up first, and when nothing is found it clears
 * StorageUnitObject. Otherwise it loads the full waste-master, storage-unit, unit-type, site,
 * zone, hazard-class and UN-image tables and joins them in memory around the single tracking
 * record. Either way it then raises PropertyChanged for the same set of caption and value names
 * plus GPS and GPSVisible. The bool result reports only whether the tracking record existed.
 */
using System.Collections.Generic;
using System.Linq;
using MvvmHelpers;
using HazMat.DataObjects;
using HazMat.DataStore.Abstractions;
using Xamarin.Forms;
using System.Threading.Tasks;

namespace HazMat.Clients.Portable
{
    public partial class IdentifyWasteViewModel : ViewModelBase
    {
        #region Public Methods

        /// <summary>
        /// Returns false when the store has no record for sTrackingID and true otherwise, even if
        /// the later joins produce no row and StorageUnitObject ends up null. Callers must await it
        /// before reading the bound properties, since StorageUnitObject is assigned only after
        /// every store read finishes.
        /// </summary>
        public async Task<bool> setTrackingIDByString(string sTrackingID)
        { 
            // Only the first match is kept, and any further records returned for the same ID are
            // ignored.
            HZP_TrackingID TrackingIDObject = (from c in await StoreManager.TrackingidStore.GetTrackingID(sTrackingID) select c).FirstOrDefault();
            if (TrackingIDObject == null)
            {
                // Clearing the previous unit stops an earlier lookup's details from staying on
                // screen after a failed one.
                StorageUnitObject = null;
                // These notifications match the success path name for name, so a view bound to any
                // of them refreshes on both outcomes. A property added to one list must be added
                // to the other.
                OnPropertyChanged("Caption_UnitID");
                OnPropertyChanged("Value_UnitID");

                OnPropertyChanged("Caption_UnitType");
                OnPropertyChanged("Value_UnitType");

                OnPropertyChanged("Caption_Site");
                OnPropertyChanged("Value_Site");

                OnPropertyChanged("Caption_Zone");
                OnPropertyChanged("Value_Zone");

                OnPropertyChanged("Caption_Location");
                OnPropertyChanged("Value_Location");

                OnPropertyChanged("Caption_TopHazard");
                OnPropertyChanged("Value_TopHazard");

                OnPropertyChanged("Caption_LastWaste");
                OnPropertyChanged("Value_LastWaste");

                OnPropertyChanged("Caption_CleanYN");
                OnPropertyChanged("Value_CleanYN");

                OnPropertyChanged("Caption_DisposalRoute");
                OnPropertyChanged("Value_DisposalRoute");

                OnPropertyChanged("Caption_TotalQty");
                OnPropertyChanged("Value_TotalQty");

                OnPropertyChanged("GPS"); 
                OnPropertyChanged("GPSVisible");

                OnPropertyChanged("Caption_DateTimeCreated");
                OnPropertyChanged("Value_DateTimeCreated");

                OnPropertyChanged("Caption_DateTimeOldest");
                OnPropertyChanged("Value_DateTimeOldest");

                OnPropertyChanged("Caption_DateTimeCleaned");
                OnPropertyChanged("Value_DateTimeCleaned");

                OnPropertyChanged("Caption_DateTimeActive");
                OnPropertyChanged("Value_DateTimeActive");

                OnPropertyChanged("Caption_DateTimeLastSeen");
                OnPropertyChanged("Value_DateTimeLastSeen");

                OnPropertyChanged("Caption_DateTimeCompliance");
                OnPropertyChanged("Value_DateTimeCompliance");
                // At this point StorageUnitObject is null and every bound property has been
                // notified.
                return false;
            }
            // Each store returns its whole table. The cast to List requires the runtime object to
            // be a List of that element type, or it throws InvalidCastException. All seven reads
            // run one after another before any joining starts.
            var WasteMasters = (List<HZP_Waste_Master>) await StoreManager.WasteMasterStore.GetItemsAsync();
            var storageUnits = (List<HZP_Storage_Units>) await StoreManager.StorageUnitStore.GetItemsAsync();
            var storageUnitTypes = (List<HZP_Storage_Unit_Types>) await StoreManager.StorageUnitTypeStore.GetItemsAsync();
            var sites = (List<HZP_Site>)await StoreManager.SiteStore.GetItemsAsync();
            var zones = (List<HZP_Zone>)await StoreManager.ZoneStore.GetItemsAsync();
            var UN_Hazard_Classes = (List<HZP_UN_Hazard_Classes>)await StoreManager.UN_Hazard_ClassesStore.GetItemsAsync();
            var UN_Images = (List<HZT_UN_Images>)await StoreManager.UN_ImagesStore.GetItemsAsync();
            // Wrapping the single record in a list lets it act as the outer source of the query,
            // so the query yields one row per combination of matches found for it.
            var trackingIDsList = new List<HZP_TrackingID>();
            trackingIDsList.Add(TrackingIDObject);
            // Every join except the storage-unit one is a left join (group join plus
            // DefaultIfEmpty), so a missing waste master, unit type, zone, site, hazard class or
            // image leaves its range variable null and the select substitutes an empty string or
            // null. The storage-unit join is inner, so with no unit whose HZ_Unit matches, the
            // query is empty. Hazard class keys on the waste master's class and image on the
            // class's image id, so a missing waste master empties both. Zone and site come from
            // where the record was created.
            var storageUnitObject = (from trackingID in trackingIDsList

                                     join WasteMaster in WasteMasters on trackingID.HZ_Waste equals WasteMaster.HZ_Waste into trackingIDs_WasteMaster
                                     from sub in trackingIDs_WasteMaster.DefaultIfEmpty()

                                     join storageUnit in storageUnits on trackingID.HZ_Unit equals storageUnit.HZ_Unit

                                     join storageUnitType in storageUnitTypes on storageUnit.HZ_UnitType equals storageUnitType.HZ_UnitType into tiwwmsu_storageUnitTypes
                                     from sub2 in tiwwmsu_storageUnitTypes.DefaultIfEmpty()

                                     join zone in zones on trackingID.HZ_ZoneCreated equals zone.HZ_Zone into trackingIDs_Zone
                                     from sub3 in trackingIDs_Zone.DefaultIfEmpty()

                                     join site in sites on trackingID.HZ_SiteCreated equals site.HZ_Site into tiwwmsuwwmz_sites
                                     from sub6 in tiwwmsuwwmz_sites.DefaultIfEmpty()

                                     join UN_Hazard_Class in UN_Hazard_Classes on sub == null ? string.Empty : sub.HZ_HazardClass equals UN_Hazard_Class.HZ_HazardClass into tiwwmsuwwmztiwwmsuwwmz_UN_Hazard_Classes
                                     from sub4 in tiwwmsuwwmztiwwmsuwwmz_UN_Hazard_Classes.DefaultIfEmpty()

                                     join UN_Image in UN_Images on sub4 == null ? string.Empty : sub4.HZ_Imageid equals UN_Image.HZ_Imageid into ti_UN_Images
                                     from sub5 in ti_UN_Images.DefaultIfEmpty()
                                     select new Storage_Xref_Waste
                                     {
                                         // The query is deferred, so these assignments run only
                                         // when FirstOrDefault enumerates it. A tracking record
                                         // with no quantity gives the default quantity.
                                         HZ_InstallationCode = trackingID.HZ_InstallationCode,
                                         HZ_Waste = trackingID == null ? string.Empty : trackingID.HZ_Waste,
                                         HZ_Description = sub == null ? string.Empty : sub.HZ_Description,
                                         HZ_HazardClass = sub == null ? string.Empty : sub.HZ_HazardClass,
                                         HZ_Site = trackingID.HZ_SiteCreated,
                                         HZ_SiteDescription = sub6 == null ? string.Empty : sub6.HZ_Description,
                                         HZ_Zone = trackingID.HZ_ZoneCreated,
                                         HZ_ZoneDescription = sub3 == null ? string.Empty : sub3.HZ_Description,
                                         HZ_TopHazard = sub == null ? string.Empty : sub.HZ_HazardClass,
                                         HZ_Unit = trackingID.HZ_Unit,
                                         HZ_UnitType = storageUnit.HZ_UnitType,
                                         HZ_DateTimeCompliance = trackingID.HZ_DateTimeCompliance,
                                         HZ_UnitDescription = sub2 == null ? string.Empty : sub2.HZ_Description,
                                         HZ_UNImage = sub5 == null ? null : sub5.HZ_UNImage,
                                         HZ_LotNumber = trackingID.HZ_LotNumber,
                                         HZ_Clean = storageUnit.HZ_Clean,
                                         HZ_OriginalDate = trackingID.HZ_OriginalDate,
                                         HZ_DateTimeActive = storageUnit.HZ_DateTimeActive,
                                         HZ_DateTimeCleaned = storageUnit.HZ_DateTimeCleaned,
                                         HZ_DateTimeCreated = storageUnit.HZ_DateTimeCreated,
                                         HZ_DateTimeLastSeen = storageUnit.HZ_DateTimeLastSeen,
                                         HZ_DateTimeOldest = storageUnit.HZ_DateTimeOldest,
                                         HZ_GPS = storageUnit.HZ_GPS,
                                         HZ_DisposalRoute = "",
                                         HZ_QtyFigure = trackingID.HZ_Qty.GetValueOrDefault(),
                                         HZ_UOM = trackingID.HZ_OriginalUOM
                                     });
            // Enumerating here is what runs the joins. If two storage units share the unit code,
            // or two waste masters share the waste code, the query yields several rows and only
            // the first is kept, in the order the stores returned them. An empty query sets
            // StorageUnitObject to null while the method still returns true.
            StorageUnitObject = storageUnitObject.FirstOrDefault();

            // These are raised only after StorageUnitObject is assigned, so bindings re-read the
            // fields against the new record rather than the old one.
            OnPropertyChanged("Caption_UnitID");
            OnPropertyChanged("Value_UnitID");

            OnPropertyChanged("Caption_UnitType");
            OnPropertyChanged("Value_UnitType");

            OnPropertyChanged("Caption_Site");
            OnPropertyChanged("Value_Site");

            OnPropertyChanged("Caption_Zone");
            OnPropertyChanged("Value_Zone");

            OnPropertyChanged("Caption_Location");
            OnPropertyChanged("Value_Location");

            OnPropertyChanged("Caption_TopHazard");
            OnPropertyChanged("Value_TopHazard");

            OnPropertyChanged("Caption_LastWaste");
            OnPropertyChanged("Value_LastWaste");

            OnPropertyChanged("Caption_CleanYN");
            OnPropertyChanged("Value_CleanYN");

            OnPropertyChanged("Caption_DisposalRoute");
            OnPropertyChanged("Value_DisposalRoute");

            OnPropertyChanged("Caption_TotalQty");
            OnPropertyChanged("Value_TotalQty");

            OnPropertyChanged("GPS");
            OnPropertyChanged("GPSVisible");

            OnPropertyChanged("Caption_DateTimeCreated");
            OnPropertyChanged("Value_DateTimeCreated");

            OnPropertyChanged("Caption_DateTimeOldest");
            OnPropertyChanged("Value_DateTimeOldest");

            OnPropertyChanged("Caption_DateTimeCleaned");
            OnPropertyChanged("Value_DateTimeCleaned");

            OnPropertyChanged("Caption_DateTimeActive");
            OnPropertyChanged("Value_DateTimeActive");

            OnPropertyChanged("Caption_DateTimeLastSeen");
            OnPropertyChanged("Value_DateTimeLastSeen");

            OnPropertyChanged("Caption_DateTimeCompliance");
            OnPropertyChanged("Value_DateTimeCompliance");
            // True means the tracking ID was found. Check StorageUnitObject for null to know
            // whether a storage unit also matched.
            return true;
        }

        #endregion
    }
}
