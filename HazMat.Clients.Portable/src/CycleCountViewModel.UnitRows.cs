/*
 * Builds cycle count display rows. Each row is a container with its last waste profile, unit type,
 * zone, UN hazard image and summed tracked quantity. One builder starts from the containers
 * counted in the current zone; the other starts from a container ID or a batch. Both fetch
 * containers and waste profiles from StoreManager stores and call LoadLookupListsAsync to fill the
 * shared lookup lists. They then sum tracking quantities per container and unit of measure and
 * left-join everything onto the containers. The lookup lists and wasteMasters are view model
 * fields, so lookups are loaded once and reused, while wasteMasters is replaced on every call.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using System.Windows.Input;

using Xamarin.Forms;
using HazMat.Utils;

using MvvmHelpers;
using HazMat.DataObjects;
using HazMat.DataObjects.HelperObjects;
using Plugin.Geolocator;
using Plugin.DeviceInfo;
using Microsoft.AppCenter.Crashes;

namespace HazMat.Clients.Portable
{
    public partial class CycleCountViewModel : ViewModelBase
    {
        /// <summary>
        /// Reads the cycle count detail records for ZoneToCylceCount.HZ_Zone, resolves their
        /// containers and returns one Storage_Xref_Waste per detail record and quantity group. The
        /// result is a deferred LINQ query, so the joins run again each time a caller enumerates
        /// it. The force flag is passed on to the container, tracking and lookup loads.
        /// </summary>
        async Task<IEnumerable<Storage_Xref_Waste>> getUnitsCountedForZone(bool force)
        {
            //Get cyclecountdetails to get list of units
            List<HZP_CycleCountDetail> countedUnits = (List<HZP_CycleCountDetail>)await StoreManager.CycleCountDetailStore.GetAllRecordsForZone(ZoneToCylceCount.HZ_Zone);

            // The store result is cast straight to a List, so the store must return one. No detail
            // records gives an empty collection rather than null.
            if (countedUnits == null || countedUnits.Count() == 0)
            {
                return new ObservableRangeCollection<Storage_Xref_Waste>();
            }
            // Distinct IDs keep the container lookup from asking for one container twice. The join
            // below still walks every detail record, so repeated details for one unit give
            // repeated rows.
            List<string> countedUnitIds = countedUnits.Select(c => c.HZ_Unit).Distinct().ToList();

            //Get Storage_Units, Waste_Master, Storage_Unit_Types and Zone 
            List<HZP_Storage_Units> storageUnits = (List<HZP_Storage_Units>)await StoreManager.StorageUnitStore.GetContainersFromListOfContainerIDs(force, countedUnitIds);

            // Detail records whose containers do not resolve are dropped later by the join; if
            // none resolve at all, the method stops here.
            if (storageUnits == null || storageUnits.Count() == 0)
            {
                return new ObservableRangeCollection<Storage_Xref_Waste>();
            }


            // Fetches only the waste profiles named by the containers' HZ_LastWaste and puts them
            // in the shared wasteMasters field, replacing whatever an earlier call left there.
            wasteMasters = (List<HZP_Waste_Master>)await StoreManager.WasteMasterStore.GetWasteProfilesForContainersLastWasteIDs(storageUnits);

            // Must finish before the query below is built, because the joins read
            // storageUnitTypes, zones, UN_Hazard_Classes and UN_Images.
            await LoadLookupListsAsync(force);
            // get zone types if empty
            if (ZoneTypes.Count <= 0)
            {
                // ZoneTypes is filled here rather than in LoadLookupListsAsync, so the
                // container/batch path never loads it; the store returns only non-disposal zone
                // types.
                ZoneTypes = (List<HZP_Zone_Types>)await StoreManager.ZoneTypesStore.GetNonDisposalZoneTypes();
            }
            // Trackingids referenced in waste_xref 
            List<cContainerQty> trackingidContainerQties = new List<cContainerQty>();
            if (storageUnits != null && storageUnits.Count() > 0)
            {
                // Groups tracking ids by container and lower-cased unit of measure and sums
                // HZ_Qty. For example, tracking ids of 2 "Gal" and 3 "gal" for one container
                // become a single entry of 5 "gal". A null UOM stays null in the key, so it forms
                // a group separate from an empty UOM, and both come out with an empty UOM string.
                trackingidContainerQties = (from trackingid in await StoreManager.TrackingidStore.GetTrackingidsForStorageUnits(storageUnits, force)
                                            group trackingid by new { trackingid.HZ_Unit, HZ_OriginalUOM = trackingid.HZ_OriginalUOM == null ? null : trackingid.HZ_OriginalUOM.ToLower() } into grp
                                            select new cContainerQty()
                                            {
                                                HZ_Unit = grp.Key.HZ_Unit,
                                                HZ_OriginalUOM = grp.Key.HZ_OriginalUOM == null ? string.Empty : grp.Key.HZ_OriginalUOM.ToLower(),
                                                HZ_Qty = grp.Sum(t => t.HZ_Qty)
                                            }).ToList();
            }
            // Create Storage_Xref_Waste from joined objects. 
            return (from ccd in
                        //from countedUnit joined with container
                        (from countedUnit in countedUnits
                         join cusu in storageUnits
                         on countedUnit.HZ_Unit equals cusu.HZ_Unit into unitGroups
                         select new { countedUnit, cusu = unitGroups.DefaultIfEmpty() }
                        into b
                         from unit in b.cusu
                         where unit != null
                         select new { b, unit })
                         .GroupJoin(
                         wasteMasters,
                         subParent => subParent.unit.HZ_LastWaste,
                         wasteMaster => wasteMaster.HZ_Waste,
                         (b, sxw) => new { b, sxw = sxw.DefaultIfEmpty() })
                         .SelectMany(
                         b => b.sxw,
                         (b, sub) => new { b, sub })
                        .GroupJoin(
                         storageUnitTypes,
                         suty => suty.b.b.unit.HZ_UnitType,
                         sut => sut.HZ_UnitType,
                         (b, sut) => new { b, sut = sut.DefaultIfEmpty() })
                         .SelectMany(
                         b => b.sut,
                         (b, sub2) => new { b, sub2 })
                         .GroupJoin(
                         zones,
                         suty => suty.b.b.b.b.unit.HZ_Zone,
                         zone => zone.HZ_Zone,
                         (b, suz) => new { b, suz = suz.DefaultIfEmpty() })
                         .SelectMany(
                         b => b.suz,
                         (b, sub3) => new { b, sub3 })
                         .GroupJoin(
                         ZoneTypes,
                         zones => (zones.sub3 == null ? string.Empty : zones.sub3.HZ_ZoneType),
                         zoneType => zoneType.HZ_ZoneType,
                         (b, zzt) => new { b, zzt })
                         .GroupJoin(
                         UN_Hazard_Classes,
                         hc => (hc.b.b.b.b.b.sub == null ? string.Empty : hc.b.b.b.b.b.sub.HZ_HazardClass),
                         unhc => unhc.HZ_HazardClass,
                         (b, wmhc) => new { b, wmhc = wmhc.DefaultIfEmpty() })
                         .SelectMany(
                         b => b.wmhc,
                         (b, sub4) => new { b, sub4 })

                         .GroupJoin(
                         UN_Images,
                         hci => (hci.sub4 == null ? string.Empty : hci.sub4.HZ_Imageid),
                         unhci => unhci.HZ_Imageid,
                         (b, hci) => new { b, hci = hci.DefaultIfEmpty() })
                         .SelectMany(
                         b => b.hci,
                         (b, sub5) => new { b, sub5 })
                        .GroupJoin(
                         trackingidContainerQties,
                         hci => (hci.b.b.b.b.b.b.b.b.b.b.b.unit.HZ_Unit),
                         unhci => unhci.HZ_Unit,
                         (b, t) => new { b, t = t.DefaultIfEmpty() })
                         .SelectMany(
                         b => b.t,
                         (b, sub6) => new
                         {
                             HZ_InstallationCode = b.b.b.b.b.b.b.b.b.b.b.b.b.unit.HZ_InstallationCode,
                             HZ_Waste = b.b.b.b.b.b.b.b.b.b.b.b.b.unit.HZ_LastWaste,
                             HZ_Description = b.b.b.b.b.b.b.b.b.b.b.sub == null ? string.Empty : b.b.b.b.b.b.b.b.b.b.b.sub.HZ_Description,
                             HZ_HazardClass = b.b.b.b.b.b.b.b.b.b.b.sub == null ? string.Empty : b.b.b.b.b.b.b.b.b.b.b.sub.HZ_HazardClass,
                             HZ_Location = b.b.b.b.b.b.b.b.b.b.b.b.b.unit.HZ_Location,
                             HZ_Site = b.b.b.b.b.b.b.b.b.b.b.b.b.unit.HZ_Site,
                             HZ_Zone = b.b.b.b.b.b.b.b.b.b.b.b.b.unit.HZ_Zone,
                             HZ_ZoneDescription = b.b.b.b.b.b.b.sub3 == null ? string.Empty : b.b.b.b.b.b.b.sub3.HZ_Description,
                             HZ_TopHazard = b.b.b.b.b.b.b.b.b.b.b.b.b.unit.HZ_TopHazard,
                             HZ_Unit = b.b.b.b.b.b.b.b.b.b.b.b.b.unit.HZ_Unit,
                             HZ_UnitType = b.b.b.b.b.b.b.b.b.b.b.b.b.unit.HZ_UnitType,
                             HZ_DateTimeCompliance = b.b.b.b.b.b.b.b.b.b.b.b.b.unit.HZ_DateTimeCompliance,
                             HZ_UnitDescription = b.b.b.b.b.b.b.b.b.sub2 == null ? string.Empty : b.b.b.b.b.b.b.b.b.sub2.HZ_Description,
                             HZ_UNImage = b.b.sub5 == null ? null : b.b.sub5.HZ_UNImage,
                             HZ_Qty = sub6 == null ? "0" : sub6.HZ_Qty + " " + sub6.HZ_OriginalUOM,
                             HZ_LotNumber = b.b.b.b.b.b.b.b.b.b.b.b.b.unit.HZ_LotNumber
                         })
                     select new Storage_Xref_Waste()
                     {
                         // The leading join keeps only detail records with a container, because of
                         // the null filter. Each GroupJoin/SelectMany pair after it is a left
                         // join: DefaultIfEmpty yields null when nothing matches. Each step wraps
                         // the previous result in a new anonymous b, so the count of .b hops picks
                         // the stage, e.g. b.b.sub5 is the UN image and the deepest .unit is the
                         // container. The hazard class is matched through the waste profile and
                         // the image through the hazard class. A container without tracking ids
                         // gets HZ_Qty "0"; otherwise it gets one row per UOM group, such as "5
                         // gal".
                         HZ_InstallationCode = ccd.HZ_InstallationCode,
                         HZ_Waste = ccd.HZ_Waste,
                         HZ_Description = ccd.HZ_Description,
                         HZ_HazardClass = ccd.HZ_HazardClass,
                         HZ_Location = ccd.HZ_Location,
                         HZ_Site = ccd.HZ_Site,
                         HZ_Zone = ccd.HZ_Zone,
                         HZ_ZoneDescription = ccd.HZ_ZoneDescription,
                         HZ_TopHazard = ccd.HZ_TopHazard,
                         HZ_Unit = ccd.HZ_Unit,
                         HZ_UnitType = ccd.HZ_UnitType,
                         HZ_DateTimeCompliance = ccd.HZ_DateTimeCompliance,
                         HZ_UnitDescription = ccd.HZ_UnitDescription,
                         HZ_UNImage = ccd.HZ_UNImage,
                         HZ_Qty = ccd.HZ_Qty,
                         HZ_LotNumber = ccd.HZ_LotNumber,
                         IsVisible = true
                     });
        }

        /// <summary>
        /// Fills each shared lookup list from its store only while that list is empty. force
        /// therefore matters only on the first load, and later calls reuse the filled lists. Each
        /// list field must already be non-null, and each store result is cast to List.
        /// </summary>
        async Task LoadLookupListsAsync(bool force)
        {
            if (storageUnitTypes.Count <= 0)
            {
                storageUnitTypes = (List<HZP_Storage_Unit_Types>)await StoreManager.StorageUnitTypeStore.GetItemsAsync(force);
            }
            
            if (zones.Count <= 0)
            {
                zones = (List<HZP_Zone>)await StoreManager.ZoneStore.GetItemsAsync(force);
            }
            if (UN_Hazard_Classes.Count <= 0)
            {
                UN_Hazard_Classes = (List<HZP_UN_Hazard_Classes>)await StoreManager.UN_Hazard_ClassesStore.GetItemsAsync(force);
            }
            if (UN_Images.Count <= 0)
            {
                UN_Images = (List<HZT_UN_Images>)await StoreManager.UN_ImagesStore.GetItemsAsync(force);
            }
        }

        /// <summary>
        /// The containers found for a count: the one with the given ID (method 1) or the ones of
        /// the given batch (method 0), as display rows with their waste, type, zone, hazard image
        /// and quantity per unit of measure, like the counted ones.
        /// </summary>
        async Task<IEnumerable<Storage_Xref_Waste>> getContainers_XRef_Waste_ByContainer_ByZone_Or_ByBatch(bool force, int byBatchOrByUnit, string unitIDOrBatchID)
        {
            // Only the value 1 searches by container ID; 0 or any other number searches by batch
            // ID.
            List<HZP_Storage_Units> units = (byBatchOrByUnit == 1
                ? await StoreManager.StorageUnitStore.GetStorageUnitsByUnit(force, unitIDOrBatchID)
                : await StoreManager.StorageUnitStore.GetStorageUnitsByBatch(force, unitIDOrBatchID)).ToList();
            // No containers gives an empty List, where the counted-unit path returns an empty
            // ObservableRangeCollection.
            if (units.Count == 0)
                return new List<Storage_Xref_Waste>();

            // Writes the same shared wasteMasters field as the counted-unit path. The lookup lists
            // are loaded after it and before the joins that read them.
            wasteMasters = (List<HZP_Waste_Master>)await StoreManager.WasteMasterStore.GetWasteProfilesForContainersLastWasteIDs(units);
            await LoadLookupListsAsync(force);

            // Same per-container, per-UOM summing as for counted units, except that a null UOM
            // becomes an empty string inside the key. Null and empty UOMs therefore fall into one
            // group: tracking ids of 4 with no UOM and 1 with "" give a single quantity of 5.
            var quantities = (await StoreManager.TrackingidStore.GetTrackingidsForStorageUnits(units, force))
                .GroupBy(t => new { t.HZ_Unit, UOM = t.HZ_OriginalUOM == null ? string.Empty : t.HZ_OriginalUOM.ToLower() })
                .Select(g => new { g.Key.HZ_Unit, g.Key.UOM, Qty = g.Sum(t => t.HZ_Qty) })
                .ToList();

            // Left joins each container to its waste profile, unit type, zone, hazard class
            // (through the profile), UN image (through the hazard class) and quantity groups. A
            // missing partner comes through as null. A container with quantities in two units of
            // measure yields two rows. ToList runs the query once, so callers get a fixed list
            // rather than a deferred query.
            return (from unit in units
                    join w in wasteMasters on unit.HZ_LastWaste equals w.HZ_Waste into gw
                    from waste in gw.DefaultIfEmpty()
                    join t in storageUnitTypes on unit.HZ_UnitType equals t.HZ_UnitType into gt
                    from type in gt.DefaultIfEmpty()
                    join z in zones on unit.HZ_Zone equals z.HZ_Zone into gz
                    from zone in gz.DefaultIfEmpty()
                    join h in UN_Hazard_Classes on (waste == null ? string.Empty : waste.HZ_HazardClass) equals h.HZ_HazardClass into gh
                    from hazard in gh.DefaultIfEmpty()
                    join i in UN_Images on (hazard == null ? string.Empty : hazard.HZ_Imageid) equals i.HZ_Imageid into gi
                    from image in gi.DefaultIfEmpty()
                    join q in quantities on unit.HZ_Unit equals q.HZ_Unit into gq
                    from qty in gq.DefaultIfEmpty()
                    select new Storage_Xref_Waste()
                    {
                        // Beyond the counted-unit rows, these rows also carry the shipped and
                        // disposed dates. Missing lookups give empty text, a null image or
                        // quantity "0".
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
                        HZ_DateTimeCompliance = unit.HZ_DateTimeCompliance,
                        HZ_DateTimeShipped = unit.HZ_DateTimeShipped,
                        HZ_DateTimeDisposed = unit.HZ_DateTimeDisposed,
                        HZ_UnitDescription = type == null ? string.Empty : type.HZ_Description,
                        HZ_UNImage = image == null ? null : image.HZ_UNImage,
                        HZ_Qty = qty == null ? "0" : qty.Qty + " " + qty.UOM,
                        HZ_LotNumber = unit.HZ_LotNumber,
                        IsVisible = true
                    }).ToList();
        }
    }
}
