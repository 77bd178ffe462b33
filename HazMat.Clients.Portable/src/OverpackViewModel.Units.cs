/*
 * Turns storage unit codes into display rows and keeps the list of units packed into a target unit
 * (IntoUnit). getStorageUnitByString looks up one unit and joins it in memory with the stored
 * reference lists and its summed tracked quantity; the load and add paths use it to build every
 * row. Loading resets the pending additions and removals and lists the units whose HZ_InUnit
 * matches the target. The add and remove commands keep AddedStorageUnits, RemoveStorageUnits and
 * StorageUnits consistent, and each change regroups the list and raises Value_TotalUnits.
 * SyncCreated pushes three stores when the sync settings allow.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using HazMat.DataStore.Abstractions;
using HazMat.DataObjects;
using HazMat.Utils.Helpers;

namespace HazMat.Clients.Portable
{
    public partial class OverpackViewModel : ViewModelBase
    {
        /// <summary>
        /// Returns null when no unit has the code; otherwise it builds exactly one row, reading
        /// every reference store in full on each call.
        /// </summary>
        public async System.Threading.Tasks.Task<Storage_Xref_Waste> getStorageUnitByString(string storageUnit){
            // Only the first matching unit is used; the forced variant below passes true instead
            // of false.
            var UnitObject = (await StoreManager.StorageUnitStore.GetStorageUnitsByUnit(false,storageUnit)).FirstOrDefault();
            if (UnitObject == null){
                return null;
            }

            var wasteMasters = (List<HZP_Waste_Master>) await StoreManager.WasteMasterStore.GetItemsAsync();
            var storageUnitTypes = (List<HZP_Storage_Unit_Types>)await StoreManager.StorageUnitTypeStore.GetItemsAsync();
            var zones = (List<HZP_Zone>)await StoreManager.ZoneStore.GetItemsAsync();
            var UN_Hazard_Classes = (List<HZP_UN_Hazard_Classes>)await StoreManager.UN_Hazard_ClassesStore.GetItemsAsync();
            var UN_Images = (List<HZT_UN_Images>)await StoreManager.UN_ImagesStore.GetItemsAsync();
            // Only the tracking IDs of this unit are loaded, so the totals below cover this unit
            // alone.
            var Trackingids = (List<HZP_TrackingID>)await StoreManager.TrackingidStore.GetTrackingidsForStorageUnit(storageUnit);
            var zonetypes = (List<HZP_Zone_Types>) await StoreManager.ZoneTypesStore.GetNonDisposalZoneTypes();
            // Sums quantity per unit and lower-cased original UOM, so 5 "KG" and 3 "kg" merge into
            // one 8 "kg" group, while a further 2 "L" forms a separate "l" group.
            var totals = Trackingids.GroupBy(trackingid => new {trackingid.HZ_Unit, Unit_UOM = trackingid.HZ_OriginalUOM.ToLower()}).Select(grp=> new {grp.Key.HZ_Unit, grp.Key.Unit_UOM, unitQty=grp.Sum(t => t.HZ_Qty)}).ToList();

            // The unit is wrapped in a one-element list so it can be the left side of the query's
            // left joins.
            var s = new List<HZP_Storage_Units>();
            s.Add(UnitObject);
            // Each join uses into/DefaultIfEmpty as a left join, so a missing waste master, unit
            // type, zone, hazard class, image or total leaves the row in place with empty text, a
            // null image or zero quantity.
            var origInfo = (from unit in s
                            join sxw in wasteMasters on unit.HZ_LastWaste equals sxw.HZ_Waste into g
                            from sub in g.DefaultIfEmpty()
                            join sut in storageUnitTypes on unit.HZ_UnitType equals sut.HZ_UnitType into gut
                            from sub2 in gut.DefaultIfEmpty()
                            join suz in zones on unit.HZ_Zone equals suz.HZ_Zone into gz
                            from sub3 in gz.DefaultIfEmpty()
                            join zzt in zonetypes on (sub3 == null ? string.Empty : sub3.HZ_ZoneType) equals zzt.HZ_ZoneType into gzt
                            join wmhc in UN_Hazard_Classes on (sub == null ? string.Empty : sub.HZ_HazardClass) equals wmhc.HZ_HazardClass into wmhct
                            from sub4 in wmhct.DefaultIfEmpty()
                            join hci in UN_Images on (sub4 == null ? string.Empty : sub4.HZ_Imageid) equals hci.HZ_Imageid into hcit
                            from sub5 in hcit.DefaultIfEmpty()
                            join t in totals on unit.HZ_Unit equals t.HZ_Unit into tot
                            from Trackingid in tot.DefaultIfEmpty()
                            select new Storage_Xref_Waste()
                            {
                                HZ_InstallationCode = unit.HZ_InstallationCode,
                                HZ_Waste = unit.HZ_LastWaste,
                                HZ_Description = sub == null ? string.Empty : sub.HZ_Description,
                                HZ_HazardClass = sub == null ? string.Empty : sub.HZ_HazardClass,
                                HZ_Location = unit.HZ_Location,
                                HZ_Site = unit.HZ_Site,
                                HZ_Zone = unit.HZ_Zone,
                                HZ_ZoneDescription = sub3 == null ? string.Empty : sub3.HZ_Description,
                                HZ_TopHazard = unit.HZ_TopHazard,
                                HZ_Unit=unit.HZ_Unit,
                                HZ_UnitType=unit.HZ_UnitType,
                                HZ_DateTimeCompliance=unit.HZ_DateTimeCompliance,
                                HZ_UnitDescription= sub2 == null ? string.Empty : sub2.HZ_Description,
                                HZ_UNImage =  sub5 == null ? (byte[])null : sub5.HZ_UNImage,
                                HZ_Qty = Trackingid == null ? "0" : Trackingid.unitQty.ToString() +" "+Trackingid.Unit_UOM,
                                HZ_QtyFigure = Trackingid == null ? 0 : Trackingid.unitQty,
                                HZ_LotNumber = unit.HZ_LotNumber,
                                HZ_UOM = Trackingid == null ? "" : Trackingid.Unit_UOM,
                                IsVisible=true,
                                IsMoving=true
                            }).FirstOrDefault();
            // Each total group adds one joined row, so a unit tracked in two UOMs yields two rows
            // and only the first group's quantity is returned.
            return origInfo;


        }

        /// <summary>
        /// The unit whose code is the Filter, as the only candidate, or none; a forced load pulls
        /// the units from the server first.
        /// </summary>
        async System.Threading.Tasks.Task<IEnumerable<Storage_Xref_Waste>> getStorageUnitsByUnit(bool force)
        {
            // The forced call's result is not used; it only refreshes the store before the lookup
            // below.
            if (force)
                await StoreManager.StorageUnitStore.GetStorageUnitsByUnit(true, Filter);

            var unit = await getStorageUnitByString(Filter);
            // Gives an empty list or a single-element list, never null.
            return unit == null ? new List<Storage_Xref_Waste>() : new List<Storage_Xref_Waste> { unit };
        }

        /// <summary>
        /// Shows the target unit (IntoUnit) and lists the units packed in it; a new target starts a
        /// new overpack, so the pending additions and removals are dropped. An unknown target sets
        /// NoSourceFound.
        /// </summary>
        async System.Threading.Tasks.Task ExecuteLoadStorageUntisAsync(bool force)
        {
            // NoSourceFound is cleared first so an earlier failed lookup's message does not remain
            // after a successful load.
            IsBusy = true;
            NoSourceFound = false;
            // Switching or reloading the target discards edits not yet saved.
            AddedStorageUnits.Clear();
            RemoveStorageUnits.Clear();
            var packed = new List<Storage_Xref_Waste>();
            if (!string.IsNullOrWhiteSpace(IntoUnit))
            {
                if (await setStorageUnitByString(IntoUnit))
                {
                    // Both sides are upper-cased and trimmed, so " ab12 " matches a stored "AB12".
                    string intoUnit = IntoUnit.ToUpper().Trim();
                    // The force flag also controls whether the unit list is reloaded; each packed
                    // unit is then resolved one by one, which rereads all reference stores per
                    // unit.
                    foreach (var unit in (await StoreManager.StorageUnitStore.GetItemsAsync(force)).Where(u => u.HZ_InUnit != null && u.HZ_InUnit.ToUpper().Trim() == intoUnit))
                        packed.Add(await getStorageUnitByString(unit.HZ_Unit));
                }
                else
                {
                    NoSourceFoundMessage = Localize.GetString("Storage_Unit_does_not_exist");
                    NoSourceFound = true;
                }
            }
            else
                await setStorageUnitByString("");
            // The list is replaced in one operation rather than cleared and refilled.
            StorageUnits.ReplaceRange(packed);
            SortUnits();
            OnPropertyChanged("Value_TotalUnits");
            IsBusy = false;
        }

        public System.Windows.Input.ICommand LoadStorageUntisCommand =>
            loadStorageUntisCommand ?? (loadStorageUntisCommand = new Xamarin.Forms.Command<bool>(async (bool force) => await ExecuteLoadStorageUntisAsync(force)));

        /// <summary>
        /// Adds the unit with the given code to the overpack's list (taking it off the removals if
        /// it was there); an unknown code sets NoSourceFound instead.
        /// </summary>
        public System.Windows.Input.ICommand AddStorageUnitCommand =>
            addStorageUnitCommand ?? (addStorageUnitCommand = new Xamarin.Forms.Command<string>(async (string unitID) =>
            {
                // Cleared up front so a previous failure message disappears once a valid code is
                // entered.
                NoSourceFound = false;
                var unit = await getStorageUnitByString(unitID);
                if (unit == null)
                {
                    NoSourceFoundMessage = Localize.GetString("Storage_Unit_does_not_exist");
                    NoSourceFound = true;
                    return;
                }
                // Re-adding a unit that was pending removal cancels the removal instead of
                // recording an addition, because it is still packed.
                var removed = RemoveStorageUnits.FirstOrDefault(u => u.HZ_Unit == unit.HZ_Unit);
                if (removed != null)
                    RemoveStorageUnits.Remove(removed);
                else if (!StorageUnits.Any(u => u.HZ_Unit == unit.HZ_Unit))
                    AddedStorageUnits.Add(unit);
                // This check is separate from the bookkeeping above because a cancelled removal
                // must also bring the unit back into the visible list.
                if (!StorageUnits.Any(u => u.HZ_Unit == unit.HZ_Unit))
                    StorageUnits.Add(unit);
                SortUnits();
                OnPropertyChanged("Value_TotalUnits");
            }));

        /// <summary>
        /// Takes the unit off the list: a unit added in this session is just dropped, any other is
        /// listed for removal from the overpack.
        /// </summary>
        public System.Windows.Input.ICommand RemoveStorageUnitCommand =>
            removeStorageUnitCommand ?? (removeStorageUnitCommand = new Xamarin.Forms.Command<Storage_Xref_Waste>((Storage_Xref_Waste unit) =>
            {
                // A unit added in this session only has its addition cancelled; any other unit was
                // packed before and is recorded for removal once.
                var added = AddedStorageUnits.FirstOrDefault(u => u.HZ_Unit == unit.HZ_Unit);
                if (added != null)
                    AddedStorageUnits.Remove(added);
                else if (!RemoveStorageUnits.Any(u => u.HZ_Unit == unit.HZ_Unit))
                    RemoveStorageUnits.Add(unit);
                // Matching is by HZ_Unit code, not by the object passed in, so a row rebuilt by
                // another lookup is still found.
                StorageUnits.Remove(StorageUnits.FirstOrDefault(u => u.HZ_Unit == unit.HZ_Unit));
                SortUnits();
                OnPropertyChanged("Value_TotalUnits");
            }));

        /// <summary>
        /// Pushes what the overpack changed (the units, their tracked items and the history) when
        /// auto sync is on, as the other applets do.
        /// </summary>
        public async void SyncCreated()
        {
            IConnection connection = Xamarin.Forms.DependencyService.Get<IConnection>();
            if (Globals.AutoSyncAfterTrans_YN == "Y")
            {
                // Syncs on any non-cellular connection, and on cellular only when cellular sync is
                // allowed.
                if ((Globals.AllowSyncOnCellular_YN == "Y" && connection.ActiveConnectionType() == ConnectionTypes.Cellular) || (connection.ActiveConnectionType() != ConnectionTypes.Cellular))
                {
                    // The stores are pushed one after another, units first, then tracking IDs,
                    // then history.
                    await StoreManager.StorageUnitStore.SyncAsync();
                    await StoreManager.TrackingidStore.SyncAsync();
                    await StoreManager.SystemHistoryStore.SyncAsync();
                }
            }
        }

        /// <summary>
        /// Groups the candidate units by waste for the list and its copy.
        /// </summary>
        public void SortUnits()
        {
            // Both grouped collections are rebuilt from StorageUnits after every change so they
            // stay in step with it.
            StorageUnitsGrouped.ReplaceRange(StorageUnits.FilterAndGroupByWaste());
            StorageUnitsGroupedCopy.ReplaceRange(StorageUnits.FilterAndGroupByWaste());
        }
    }
}
