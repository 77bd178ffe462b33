/*
 * Looks up one storage unit by its identifier and joins it with its last waste profile and cached
 * reference lists (unit types, sites, zones, UN hazard classes, UN images and disposal routes).
 * The result is one flat record, which becomes the view model's current storage unit. The
 * reference lists are shared fields of this partial view model that load lazily, so later calls
 * reuse them. After the record is set or cleared, a fixed set of caption and value property names
 * is raised so bound views read them again.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using HazMat.DataStore.Abstractions;
using HazMat.DataObjects;
using Xamarin.Forms;
using MvvmHelpers;
using Microsoft.AppCenter.Crashes;

namespace HazMat.Clients.Portable
{
    public partial class IdentifyWasteViewModel : ViewModelBase
    {
        /// <summary>
        /// Returns false when no unit matches, and StorageUnitObject is then null. It returns true
        /// once the joined record has been built and announced.
        /// </summary>
        public async Task<bool> setStorageUnitByString(string storageUnit)
        {
            // Only the first unit the store returns is used, and any further matches are ignored.
            HZP_Storage_Units UnitObject = (await StoreManager.StorageUnitStore.GetStorageUnitsByUnit(false, storageUnit, false)).FirstOrDefault();

            // When no unit is found, the current record is cleared and every bound property is
            // announced. Without this, views would keep showing the previous unit's values.
            if (UnitObject == null)
            {
                StorageUnitObject = null;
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
                // The method returns here before any waste profile or reference list is loaded.
                return false;
            }
    
            // The waste profile is fetched on every call, for this one unit's last waste ID. The
            // direct cast needs the store to return a List instance.
            wasteMasters = (List<HZP_Waste_Master>)await StoreManager.WasteMasterStore.GetWasteProfilesForContainersLastWasteIDs(new List<HZP_Storage_Units> { UnitObject });
            // Each reference list must already be a non-null list before the first call. A count
            // of zero means "not yet loaded", so a table with no rows is queried again on every
            // call.
            if (storageUnitTypes.Count <= 0)
            {
                storageUnitTypes = (List<HZP_Storage_Unit_Types>)await StoreManager.StorageUnitTypeStore.GetItemsAsync(false);
            }            

            if (sites.Count <= 0)
            {
                sites = (List<HZP_Site>)await StoreManager.SiteStore.GetItemsAsync(false);
            }

            if (zones.Count <= 0)
            {
                zones = (List<HZP_Zone>)await StoreManager.ZoneStore.GetItemsAsync(false);
            }            

            if (UN_Hazard_Classes.Count <= 0)
            {
                UN_Hazard_Classes = (List<HZP_UN_Hazard_Classes>)await StoreManager.UN_Hazard_ClassesStore.GetItemsAsync(false);
            }

            if (UN_Images.Count <= 0)
            {
                UN_Images = (List<HZT_UN_Images>)await StoreManager.UN_ImagesStore.GetItemsAsync(false);
            }

            if (DisposalRoutes.Count <= 0)
            {
                // Disposal routes are copied with ToList instead of being cast, so any enumerable
                // from the store works here.
                DisposalRoutes = (await StoreManager.Disposal_Route_HeaderStore.GetItemsAsync(false)).ToList();
            }

            // Each join...into followed by DefaultIfEmpty is a left outer join. The unit is always
            // kept, and a missing match leaves that range variable null. The hazard class key
            // comes from the waste profile, and the image key comes from the hazard class. Both
            // fall back to string.Empty, so a missing profile never dereferences null. For
            // example, a unit whose last waste has no profile gives null for sub, then no hazard
            // class, then no image. If a lookup list has several rows with the same key, the query
            // yields one row per combination.
            var result = (from unit in new List<HZP_Storage_Units> { UnitObject }
                          join sxw in wasteMasters
                          on unit.HZ_LastWaste equals sxw.HZ_Waste into j
                          from sub in j.DefaultIfEmpty()
                          join st in storageUnitTypes
                             on unit.HZ_UnitType equals st.HZ_UnitType into j2
                          from sub2 in j2.DefaultIfEmpty()
                          join su in zones
                             on unit.HZ_Zone equals su.HZ_Zone into j3
                          from suz in j3.DefaultIfEmpty()
                          join sus in sites
                               on unit.HZ_Site equals sus.HZ_Site into j4
                          from sub7 in j4.DefaultIfEmpty()
                          join wmhc in UN_Hazard_Classes
                               on (sub == null ? string.Empty : sub.HZ_HazardClass) equals wmhc.HZ_HazardClass into j5
                          from sub4 in j5.DefaultIfEmpty()
                          join hci in UN_Images
                               on (sub4 == null ? string.Empty : sub4.HZ_Imageid) equals hci.HZ_Imageid into j6
                          from sub5 in j6.DefaultIfEmpty()
                          join dr in DisposalRoutes
                               on unit.HZ_DisposalRouteid equals dr.HZ_RouteID into j7
                          from sub6 in j7.DefaultIfEmpty()
                          select new Storage_Xref_Waste()
                          {
                              // Unmatched lookups give string.Empty for descriptions and the
                              // disposal route, but null for HZ_UNImage. Bound views must
                              // therefore handle a missing image as null, not as empty.
                              HZ_InstallationCode = unit.HZ_InstallationCode,
                              HZ_Waste = unit == null ? string.Empty : unit.HZ_LastWaste,
                              HZ_Description = sub == null ? string.Empty : sub.HZ_Description,
                              HZ_HazardClass = sub == null ? string.Empty : sub.HZ_HazardClass,
                              HZ_Location = unit.HZ_Location,
                              HZ_Site = unit.HZ_Site,
                              HZ_SiteDescription = sub7 == null ? string.Empty : sub7.HZ_Description,
                              HZ_Zone = unit.HZ_Zone,
                              HZ_ZoneDescription = suz == null ? string.Empty : suz.HZ_Description,
                              HZ_TopHazard = unit.HZ_TopHazard,
                              HZ_Unit = unit.HZ_Unit,
                              HZ_UnitType = unit.HZ_UnitType,
                              HZ_DateTimeCompliance = unit.HZ_DateTimeCompliance,
                              HZ_UnitDescription = sub2 == null ? string.Empty : sub2.HZ_Description,
                              HZ_UNImage = sub5 == null ? null : sub5.HZ_UNImage,
                              HZ_LotNumber = unit.HZ_LotNumber,
                              HZ_Clean = unit.HZ_Clean,
                              HZ_DateTimeActive = unit.HZ_DateTimeActive,
                              HZ_DateTimeCleaned = unit.HZ_DateTimeCleaned,
                              HZ_DateTimeCreated = unit.HZ_DateTimeCreated,
                              HZ_DateTimeLastSeen = unit.HZ_DateTimeLastSeen,
                              HZ_DateTimeOldest = unit.HZ_DateTimeOldest,
                              HZ_GPS = unit.HZ_GPS,
                              HZ_DisposalRoute = sub6 == null ? string.Empty : sub6.HZ_RouteDescription,
                              HZ_DateTimeShipped = unit.HZ_DateTimeShipped
                          });

            // The deferred query runs here. Only its first row is kept, so duplicate keys in a
            // lookup list quietly pick whichever match comes first.
            StorageUnitObject = result.FirstOrDefault();

            // These are the same property names as in the not-found branch, in the same order. Any
            // property added to the display has to be raised in both places, or it will show stale
            // data after one of the two outcomes.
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

            // Success means StorageUnitObject is set from the joined row. Its lookup descriptions
            // may still be empty where a reference row was missing.
            return true;
        }
    }
}
