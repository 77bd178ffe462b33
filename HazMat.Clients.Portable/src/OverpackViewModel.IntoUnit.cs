/*
 * Looks up a storage unit by its identifier string and enriches it with descriptions from several
 * reference stores. The enriched record is stored in IntoUnitObject, and change notifications are
 * then raised for a fixed set of caption and value properties plus GPS and GPSVisible so bound
 * views re-read them. The found and not-found paths both raise that same set. The not-found path
 * clears IntoUnitObject first and returns false. The found path returns true. Each store read is
 * awaited in turn, so the reference tables load one after another.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using HazMat.DataObjects;

namespace HazMat.Clients.Portable
{
    public partial class OverpackViewModel : ViewModelBase
    {
        /// <summary>
        /// Returns false when the unit query yields nothing and true otherwise. In both cases
        /// IntoUnitObject is overwritten and the same notifications fire, so callers can rely on
        /// the view reflecting the latest lookup.
        /// </summary>
        public async Task<bool> setStorageUnitByString(string storageUnit)
        {
            // Only the first unit returned for the string is used. If the query yields none,
            // FirstOrDefault gives null, which sends control to the not-found branch.
            var UnitObject = (await StoreManager.StorageUnitStore.GetStorageUnitsByUnit(false, storageUnit, false)).FirstOrDefault();

            if (UnitObject == null)
            {
                // Nulling IntoUnitObject before notifying means a unit from an earlier successful
                // lookup does not stay on screen after a failed one.
                IntoUnitObject = null;
                // This notification list matches the one on the success path; a property added to
                // one list needs adding to the other, or it will go stale on that path.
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
                OnPropertyChanged("Caption_TotalUnits");
                OnPropertyChanged("Value_TotalUnits");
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
                return false;
            }

            // These direct casts need each store to return a List at runtime; any other collection
            // type throws InvalidCastException. Every reference table is loaded in full and
            // filtered in memory by the query below.
            var wasteMasters = (List<HZP_Waste_Master>)await StoreManager.WasteMasterStore.GetItemsAsync(false);
            var storageUnitTypes = (List<HZP_Storage_Unit_Types>)await StoreManager.StorageUnitTypeStore.GetItemsAsync(false);
            var sites = (List<HZP_Site>)await StoreManager.SiteStore.GetItemsAsync(false);
            var zones = (List<HZP_Zone>)await StoreManager.ZoneStore.GetItemsAsync(false);
            var UN_Hazard_Classes = (List<HZP_UN_Hazard_Classes>)await StoreManager.UN_Hazard_ClassesStore.GetItemsAsync(false);
            var UN_Images = (List<HZT_UN_Images>)await StoreManager.UN_ImagesStore.GetItemsAsync(false);

            // Disposal routes are copied with ToList rather than cast, so this store may return
            // any sequence.
            var Disposal_Routes = (await StoreManager.Disposal_Route_HeaderStore.GetItemsAsync(false)).ToList();

            // The single unit is wrapped in a list so it can act as the source sequence of the
            // query expression.
            var vUnitObjects = new List<HZP_Storage_Units>();
            vUnitObjects.Add(UnitObject);

            // Each join with into and DefaultIfEmpty is a left outer join, so a unit missing a
            // match still produces a row with that range variable null. The hazard class join is
            // keyed on the waste master's class, and the image join is keyed on the hazard class's
            // image id. For example, if HZ_LastWaste matches no waste master, sub is null, the
            // hazard key becomes string.Empty, and sub4 and sub5 are null unless a row actually
            // has an empty key. Duplicate matching keys multiply the rows, and FirstOrDefault
            // keeps the first.
            var vUnitObject =
            (
                from unit in vUnitObjects
                join wasteMaster in wasteMasters on unit.HZ_LastWaste equals wasteMaster.HZ_Waste into sxw
                from sub in sxw.DefaultIfEmpty()
                join storageUnitType in storageUnitTypes on unit.HZ_UnitType equals storageUnitType.HZ_UnitType into sut
                from sub2 in sut.DefaultIfEmpty()
                join zone in zones on unit.HZ_Zone equals zone.HZ_Zone into suz
                from sub3 in suz.DefaultIfEmpty()
                join site in sites on unit.HZ_Site equals site.HZ_Site into sus
                from sub7 in sus.DefaultIfEmpty()
                join UN_Hazard_Class in UN_Hazard_Classes on (sub == null ? string.Empty : sub.HZ_HazardClass) equals UN_Hazard_Class.HZ_HazardClass into wmhc
                from sub4 in wmhc.DefaultIfEmpty()
                join UN_Image in UN_Images on (sub4 == null ? string.Empty : sub4.HZ_Imageid) equals UN_Image.HZ_Imageid into hci
                from sub5 in hci.DefaultIfEmpty()
                join DisposalRoute in Disposal_Routes on unit.HZ_DisposalRouteid equals DisposalRoute.HZ_RouteID into dr
                from sub6 in dr.DefaultIfEmpty()
                select new Storage_Xref_Waste
                {
                    // Unit fields are copied directly. Lookup descriptions fall back to empty
                    // strings when their join found nothing, while HZ_UNImage falls back to null.
                    HZ_InstallationCode = unit.HZ_InstallationCode,
                    HZ_Waste = unit == null ? string.Empty : unit.HZ_LastWaste,
                    HZ_Description = sub == null ? string.Empty : sub.HZ_Description,
                    HZ_HazardClass = sub == null ? string.Empty : sub.HZ_HazardClass,
                    HZ_Location = unit.HZ_Location,
                    HZ_Site = unit.HZ_Site,
                    HZ_SiteDescription = sub7 == null ? string.Empty : sub7.HZ_Description,
                    HZ_Zone = unit.HZ_Zone,
                    HZ_ZoneDescription = sub3 == null ? string.Empty : sub3.HZ_Description,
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
                    HZ_DisposalRoute = sub6 == null ? "" : sub6.HZ_RouteDescription
                }
            ).FirstOrDefault();

            // vUnitObject cannot be null here, because a chain of left joins over one non-null
            // unit always yields at least one row.
            IntoUnitObject = vUnitObject;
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
            OnPropertyChanged("Caption_TotalUnits");
            OnPropertyChanged("Value_TotalUnits");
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
            // True tells the caller that a matching unit was found and assigned, after the bound
            // properties have been notified.
            return true;
        }
    }
}
