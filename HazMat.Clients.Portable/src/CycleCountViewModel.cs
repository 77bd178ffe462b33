/*
 * Runs a zone stock check (cycle count) screen. The user picks a zone, then enters container or
 * batch IDs whose units are added to that zone's counted list. ExecuteZoneCycleCountAsync must run
 * first: after asking the user, it finds or creates the in-progress header for ZoneToCylceCount
 * and loads the units already counted. ExecuteFilterStorageUnitsAsync then looks up units for
 * UnitIDOrBatchID and asks the user to confirm shipped, disposed or other-zone containers. It adds
 * each unit not yet on this count, or offers to remove a single container that is already on it.
 * The zone, batch and counted units live in the shared countedUnitsObject, and SortUnits regroups
 * the counted list for display.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using System.Windows.Input;
using Xamarin.Forms;
using Plugin.DeviceInfo;
using HazMatDLL;
using MvvmHelpers;
using HazMat.Utils;
using HazMat.DataObjects;
using HazMat.Utils.Helpers;
using HazMat.DataStore.Abstractions;


namespace HazMat.Clients.Portable
{
    public partial class CycleCountViewModel : ViewModelBase
    {
        #region Properties
        /// <summary>
        /// countedUnitsObject is created before anything else, because ZoneToCylceCount,
        /// FromBatchObject, CountedUnits and Unit_Counter_Text all read through it and would throw
        /// on a null object.
        /// </summary>
        public CycleCountViewModel(INavigation navigation, List<HZP_MobileMenusAppletDetails> appParams)
            : base(navigation)
        {
            countedUnitsObject = new CycleCountObject();

            SetParams(appParams);
        }

        ObservableRangeCollection<Storage_Xref_Waste> _UnitsCountedForZone;
        /// <summary>
        /// Created on first read. Each read also copies the current count into Unit_Counter, which
        /// raises the change for Unit_Counter_Text, so reading the list refreshes the displayed
        /// count.
        /// </summary>
        public ObservableRangeCollection<Storage_Xref_Waste> UnitsCountedForZone
        {
            get
            {
                if (_UnitsCountedForZone == null)
                {
                    _UnitsCountedForZone = new ObservableRangeCollection<Storage_Xref_Waste>();
                }
                Unit_Counter = _UnitsCountedForZone.Count;

                return _UnitsCountedForZone;
            }
        }

        //add just for grouping
        public ObservableRangeCollection<GroupedStorageUnitCollection<string, Storage_Xref_Waste>> UnitsCountedForZoneGrouped { get; set; } =
            new ObservableRangeCollection<GroupedStorageUnitCollection<string, Storage_Xref_Waste>>();

        /// <summary>
        /// Filled by SortUnits alongside UnitsCountedForZoneGrouped, from a second
        /// FilterAndGroupByWaste call over the same counted list.
        /// </summary>
        public ObservableRangeCollection<GroupedStorageUnitCollection<string, Storage_Xref_Waste>> UnitsCountedForZoneGroupedCopy { get; set; } =
            new ObservableRangeCollection<GroupedStorageUnitCollection<string, Storage_Xref_Waste>>();

        /// <summary>
        /// Filled on first use by setZoneByString, which loads it only while it is empty.
        /// </summary>
        public ObservableRangeCollection<HZP_Zone> Zones { get; } = new ObservableRangeCollection<HZP_Zone>();
        public ObservableRangeCollection<HZP_Batch_Info> Batches { get; } = new ObservableRangeCollection<HZP_Batch_Info>();

        List<HZP_Waste_Master> wasteMasters = new List<HZP_Waste_Master>();
        List<HZP_Storage_Unit_Types> storageUnitTypes = new List<HZP_Storage_Unit_Types>();
        List<HZP_Zone> zones = new List<HZP_Zone>();
        List<HZP_UN_Hazard_Classes> UN_Hazard_Classes = new List<HZP_UN_Hazard_Classes>();
        List<HZT_UN_Images> UN_Images = new List<HZT_UN_Images>();
        List<HZP_Zone_Types> ZoneTypes = new List<HZP_Zone_Types>();

        public HZP_CycleCountHeader CycleCountHeader { get; set; }
        /// <summary>
        /// Kept on countedUnitsObject rather than in a field, and notifies only when the value
        /// changes. A null zone means none is chosen: Unit_Counter_Text is then blank and
        /// ExecuteZoneCycleCountAsync empties the counted list.
        /// </summary>
        public HZP_Zone ZoneToCylceCount
        {
            get { return countedUnitsObject.ZoneToCylceCount; }
            set
            {
                if (countedUnitsObject.ZoneToCylceCount != value)
                {
                    countedUnitsObject.ZoneToCylceCount = value;
                    OnPropertyChanged("ZoneToCylceCount");
                }
            }
        }
        public HZP_Batch_Info FromBatchObject
        {
            get { return countedUnitsObject.FromBatchObject; }
            set
            {
                if (countedUnitsObject.FromBatchObject != value)
                {
                    countedUnitsObject.FromBatchObject = value;
                    OnPropertyChanged("FromBatchObject");
                }
            }
        }
        private string _nextUnit;
        public string NextUnit
        {
            get { return _nextUnit; }
            set
            {
                if (_nextUnit != value)
                {
                    _nextUnit = value;
                    OnPropertyChanged("NextUnit");
                }
            }
        }


        /// <summary>
        /// Loads Zones through getZones(false) only when the collection is empty, then picks the
        /// first zone whose code matches without regard to case. The stored code is trimmed and
        /// upper-cased but the argument is only upper-cased, so "a1" matches a stored "A1 " while "
        /// a1" does not. It returns false and leaves ZoneToCylceCount null when nothing matches.
        /// </summary>
        public async Task<bool> setZoneByString(string zone)
        {
            if (Zones.Count <= 0)
                Zones.ReplaceRange(await getZones(false));

            ZoneToCylceCount = Zones.Where(u => u.HZ_Zone.ToUpper().Trim() == zone.ToUpper()).FirstOrDefault();

            if (ZoneToCylceCount == null)
                return false;

            return true;
        }

        /// <summary>
        /// Forwards to countedUnitsObject without raising a property change, so views are not told
        /// when the list is replaced.
        /// </summary>
        public List<Storage_Xref_Waste> CountedUnits
        {
            get { return countedUnitsObject.CountedUnits; }
            set
            {
                if (countedUnitsObject.CountedUnits != value)
                {
                    countedUnitsObject.CountedUnits = value;
                }
            }
        }

        void SetParams(List<HZP_MobileMenusAppletDetails> appParams)
        {
            foreach (HZP_MobileMenusAppletDetails p in appParams)
            {
                p.HZ_ParamName.Trim();
            }
        }


        #endregion

        int _Unit_Counter;
        /// <summary>
        /// The setter announces Unit_Counter_Text rather than Unit_Counter, because the formatted
        /// text is what depends on the count.
        /// </summary>
        public int Unit_Counter
        {
            get
            {
                return _Unit_Counter;
            }
            set
            {
                _Unit_Counter = value;
                OnPropertyChanged("Unit_Counter_Text");
            }
        }

        /// <summary>
        /// Shared scratch fields that every prompt overwrites: msg holds the alert text and result
        /// holds the last Yes/No answer.
        /// </summary>
        string msg;
        bool result;

        /// <summary>
        /// Blank until a zone is chosen. Otherwise the localized "Containers_Counted_X" format gets
        /// the count in its {0} placeholder, so a count of 3 fills in "3".
        /// </summary>
        public string Unit_Counter_Text
        {
            get
            {
                if (countedUnitsObject.ZoneToCylceCount == null)
                    return "";

                msg = Localize.GetString("Containers_Counted_X", "");
                return string.Format(msg, _Unit_Counter.ToString());
            }
        }

        public CycleCountObject countedUnitsObject;

        #region Get/Set Local Vars

        /// <summary>
        /// Holds the entered container ID or batch ID, read according to
        /// CylceCountMethod_ByBatchOrByUnit. Setting it raises no change notification.
        /// </summary>
        string _UnitIDOrBatchID = "";
        public string UnitIDOrBatchID
        {
            get
            {
                return _UnitIDOrBatchID;
            }
            set
            {
                _UnitIDOrBatchID = value;
            }
        }

        /// <summary>
        /// 1 means by container and 0 means by batch, judging by the messages InventoryNotFound and
        /// ExecuteFilterStorageUnitsAsync choose. Any other value makes the lookup find nothing, so
        /// every entry is reported as not found.
        /// </summary>
        public int CylceCountMethod_ByBatchOrByUnit { get; set; }

        /// <summary>
        /// Both grouped collections are rebuilt from the whole counted list, not patched, so they
        /// match it after any add or remove.
        /// </summary>
        public void SortUnits()
        {
            UnitsCountedForZoneGrouped.ReplaceRange(UnitsCountedForZone.FilterAndGroupByWaste());
            UnitsCountedForZoneGroupedCopy.ReplaceRange(UnitsCountedForZone.FilterAndGroupByWaste());
        }

        #endregion

        #region Observable Property INPC

        bool inventoryNotFound = false;
        /// <summary>
        /// The message is built before SetProperty, so it is already filled in when the flag turns
        /// true. It uses UnitIDOrBatchID, which must be set first. Setting false leaves the old
        /// message in place.
        /// </summary>
        public bool InventoryNotFound
        {
            get { return inventoryNotFound; }
            set
            {
                if (value)
                {
                    if (CylceCountMethod_ByBatchOrByUnit == 1)
                        InventoryNotFoundMessage = String.Format(Localize.GetString("No_Inventory_Found_For_Container_X", ""), UnitIDOrBatchID);
                    else
                        InventoryNotFoundMessage = String.Format(Localize.GetString("No_Inventory_Found_For_Batch_X", ""), UnitIDOrBatchID);
                }
                SetProperty(ref inventoryNotFound, value);
            }
        }

        string inventoryNotFoundMessage = "";
        public string InventoryNotFoundMessage
        {
            get { return inventoryNotFoundMessage; }
            set { SetProperty(ref inventoryNotFoundMessage, value); }
        }

        #endregion

        #region Functions

        /// <summary>
        /// Needs ZoneToCylceCount set, for example by setZoneByString. It resumes the zone's
        /// in-progress header or creates a new one, asking the user each time. It then loads the
        /// zone's counted units and regroups them.
        /// </summary>
        public async Task ExecuteZoneCycleCountAsync(bool force = false)
        {
            force = false;
            
            try
            {
                IsBusy = true;
                
                if (ZoneToCylceCount != null)
                {
                    // A null result means no stock check is in progress for the zone, so the user
                    // is offered a new one. The prompt mentions the last completed check when
                    // there is one.
                    CycleCountHeader = await StoreManager.CycleCountHeaderStore.GetZoneRecord(ZoneToCylceCount.HZ_Zone);

                    if (CycleCountHeader == null)
                    {
                        var CompletedCycleCountHeader = await StoreManager.CycleCountHeaderStore.GetZoneCompletedRecord(ZoneToCylceCount.HZ_Zone);

                        if (CompletedCycleCountHeader == null)
                            msg = String.Format("There is no previous Stock Check performed for this Zone.{0}{0}Do you want to proceed to Stock Check this Zone?", Environment.NewLine);
                        else
                            msg = String.Format("The previous Stock Check for this Zone was completed on {1}.{0}{0}Are you sure you want to perform a NEW Stock Check of this Zone?", Environment.NewLine, CompletedCycleCountHeader.HZ_CommitDate.Value.ToString("dd MMM yy"));
                        
                        // Answering No clears ZoneToCylceCount, which blanks Unit_Counter_Text and
                        // stops before any header is created.
                        result = await Globals.App.MainPage.DisplayAlert("", msg, "Yes", "No");

                        if (result == false)
                        {
                            IsBusy = false;
                            ZoneToCylceCount = null;
                            return;
                        }
                        // The new header takes its HZ_CycleCountID from the next record key. Later
                        // scans compare each unit's detail record against that ID.
                        cClientNextIDs.NextIdsResult nextIDs = await cClientNextIDs.NextRecordKeyID("");

                        CycleCountHeader = new HZP_CycleCountHeader
                        {
                            HZ_Site = Globals.user.HZ_Site,
                            HZ_Zone = ZoneToCylceCount.HZ_Zone,
                            HZ_CycleCountID = nextIDs.NextID,
                            HZ_StartDate = DateTime.Now,
                            HZ_StartUserID = Globals.user.HZ_User,
                            HZ_LastUserID = Globals.user.HZ_User,
                            HZ_LastActivityDate = DateTime.Now
                        };
                        await StoreManager.CycleCountHeaderStore.InsertAsync(CycleCountHeader);
                        // The zone's header is read back after the insert, so CycleCountHeader
                        // holds the record as the store returns it.
                        CycleCountHeader = await StoreManager.CycleCountHeaderStore.GetZoneRecord(ZoneToCylceCount.HZ_Zone);
                    }
                    else
                    {
                        msg = String.Format("There is a Stock Check in progress for this Zone.{0}{0}Started: {1}{0}Last Activity: {2}{0}{0}Do you want to resume the Stock Check for this Zone?", Environment.NewLine, CycleCountHeader.HZ_StartDate.Value.ToString("dd MMM yy"), CycleCountHeader.HZ_LastActivityDate.Value.ToString("dd MMM yy"));
                        result = await Globals.App.MainPage.DisplayAlert("", msg, "Yes", "No");

                        if (result == false)
                        {
                            IsBusy = false;
                            ZoneToCylceCount = null;
                            return;
                        }
                    }
                    
                    var FoundUnits = await getUnitsCountedForZone(force);
                    
                    // The list is replaced even when the zone has no counted units, so the
                    // previous zone's units are cleared.
                    UnitsCountedForZone.ReplaceRange(FoundUnits);
                }
                else
                    UnitsCountedForZone.ReplaceRange(new ObservableRangeCollection<Storage_Xref_Waste>());
                
                // Runs on both branches, so the grouped views are emptied when no zone is chosen.
                SortUnits();
                
                IsBusy = false;
            }
            catch (Exception ex)
            {
                // Any failure in the flow is shown to the user as an alert and not rethrown. The
                // finally block then clears IsBusy, including after the early returns inside the
                // try.
                await Globals.App.MainPage.DisplayAlert("", ex.Message, "Ok");
            }
            finally
            {
                IsBusy = false;
            }

        }

        ICommand filterStorageUnitsCommand;

        public ICommand FilterStorageUntisCommand
        {
            // Created once and reused. The bool command parameter is passed through as the force
            // argument.
            get { return filterStorageUnitsCommand ?? (filterStorageUnitsCommand = new Command<bool>(async (f) => await ExecuteFilterStorageUnitsAsync(f))); }
        }

        ICommand loadLists;

        /// <summary>
        /// Depends on CycleCountHeader and ZoneToCylceCount from ExecuteZoneCycleCountAsync. A call
        /// made while IsBusy is set returns at once, so a repeated scan cannot run two lookups over
        /// the same list.
        /// </summary>
        public async Task ExecuteFilterStorageUnitsAsync(bool force = false)
        {
            if (IsBusy)
                return;
            force = false;

            IsBusy = true;

            // Clears the previous not-found state before each lookup, so a stale message is not
            // shown for the new entry.
            InventoryNotFound = false;

            if (String.IsNullOrWhiteSpace(UnitIDOrBatchID))
            {
                IsBusy = false;
                return;
            }

            List<Storage_Xref_Waste> FoundUnits = new List<Storage_Xref_Waste>();
            if (CylceCountMethod_ByBatchOrByUnit == 1 || CylceCountMethod_ByBatchOrByUnit == 0)
                FoundUnits = (await getContainers_XRef_Waste_ByContainer_ByZone_Or_ByBatch(force, CylceCountMethod_ByBatchOrByUnit, UnitIDOrBatchID)).ToList();

            // Setting this to true builds the not-found message from UnitIDOrBatchID before
            // stopping.
            InventoryNotFound = FoundUnits.Count == 0;

            if (InventoryNotFound)
            {
                IsBusy = false;
                return;
            }

            // A single container that is already on this stock check is treated as a request to
            // remove it. Answering No leaves it counted.
            if (FoundUnits.Count == 1 && CylceCountMethod_ByBatchOrByUnit == 1)
            {
                var ccd = (await StoreManager.CycleCountDetailStore.GetCycleCountForUnit(FoundUnits[0].HZ_Unit)).FirstOrDefault();
                if (ccd != null)
                    if (ccd.HZ_CycleCountID == CycleCountHeader.HZ_CycleCountID)
                    {
                        msg = String.Format("This Contianer is already included on this Stock Check.{0}{0}Do you want to remove this Container for this Stock Check?", Environment.NewLine);
                        result = await Globals.App.MainPage.DisplayAlert("", msg, "Yes", "No");

                        if (result == false)
                        {
                            IsBusy = false;
                            return;
                        }

                        // The list entry is matched by HZ_Unit against the entered text exactly as
                        // typed.
                        var RemoveUnit = UnitsCountedForZone.Where(u => u.HZ_Unit == UnitIDOrBatchID).FirstOrDefault();
                        if (RemoveUnit != null)
                        {
                            UnitsCountedForZone.Remove(RemoveUnit);
                            ExecuteRemoveUnitFromCycleCount(FoundUnits[0]);
                        }

                        SortUnits();

                        IsBusy = false;
                        return;
                    }
            }
            #region Check Found Units
            // Batch mode runs up to four prompts before anything is added: shipped, disposed and
            // other-zone counts, then a final total. Any No aborts the whole batch. For example, a
            // batch of 5 with 2 shipped asks about "(2)" and then about "(5)" containers.
            int cnt = 0;
            if (CylceCountMethod_ByBatchOrByUnit == 0)
            {
                if (FoundUnits.Count > 0)
                {
                    cnt = FoundUnits.Where(u => u.HZ_DateTimeShipped != null).Count();
                    if (cnt > 0)
                    {
                        msg = String.Format("There are ({1}) Container(s) for this Batch that are recorded in the system as having been Shipped.{0}{0}Do you want to include these Container(s) on the Stock Check?", Environment.NewLine, cnt.ToString().Trim());
                        result = await Globals.App.MainPage.DisplayAlert("", msg, "Yes", "No");

                        if (result == false)
                        {
                            IsBusy = false;
                            return;
                        }
                    }
                    cnt = FoundUnits.Where(u => u.HZ_DateTimeDisposed != null).Count();
                    if (cnt > 0)
                    {
                        msg = String.Format("There are ({1}) Container(s) for this Batch that are recorded in the system as having been Disposed.{0}{0}Do you want to include these Container(s) on the Stock Check?", Environment.NewLine, cnt.ToString().Trim());
                        result = await Globals.App.MainPage.DisplayAlert("", msg, "Yes", "No");

                        if (result == false)
                        {
                            IsBusy = false;
                            return;
                        }
                    }
                    // Compares each container's zone code with the zone being checked, so
                    // containers stored elsewhere are counted here only once the user confirms.
                    cnt = FoundUnits.Where(u => u.HZ_Zone != ZoneToCylceCount.HZ_Zone).Count();
                    if (cnt > 0)
                    {
                        msg = String.Format("There are ({1}) Container(s) for this Batch whose Zone does not match the Zone being stock checked.{0}{0}Do you want to include these Container(s) on the Stock Check?", Environment.NewLine, cnt.ToString().Trim());
                        result = await Globals.App.MainPage.DisplayAlert("", msg, "Yes", "No");

                        if (result == false)
                        {
                            IsBusy = false;
                            return;
                        }
                    }

                    msg = String.Format("The Batch ({1}) contains ({2}) Containers.{0}{0}Do you want to include these Container(s) on the Stock Check?", Environment.NewLine, UnitIDOrBatchID, FoundUnits.Count().ToString().Trim());
                    result = await Globals.App.MainPage.DisplayAlert("", msg, "Yes", "No");

                    if (result == false)
                    {
                        IsBusy = false;
                        return;
                    }
                }
            }
            #endregion

            // In container mode each unit gets its own shipped and disposed prompts, where No
            // aborts. A zone mismatch only shows an Ok notice and the unit is still added.
            foreach (Storage_Xref_Waste f in FoundUnits)
            {
                #region Check Found Unit
                if (CylceCountMethod_ByBatchOrByUnit == 1)
                {
                    if (f.HZ_DateTimeShipped != null)
                    {
                        msg = String.Format("This Container is recorded in the system as having been Shipped on ({1}).{0}{0}Do you want to include this Container on the Stock Check?", Environment.NewLine, f.HZ_DateTimeShipped.Value.ToString("dd MMM yy"), f.HZ_Unit);
                        result = await Globals.App.MainPage.DisplayAlert("", msg, "Yes", "No");

                        if (result == false)
                        {
                            IsBusy = false;
                            return;
                        }
                    }
                    if (f.HZ_DateTimeDisposed != null)
                    {
                        msg = String.Format("This Container is recorded in the system as having been Disposed on ({1}).{0}{0}Do you want to include this Container on the Stock Check?", Environment.NewLine, f.HZ_DateTimeDisposed.Value.ToString("dd MMM yy"), f.HZ_Unit);
                        result = await Globals.App.MainPage.DisplayAlert("", msg, "Yes", "No");

                        if (result == false)
                        {
                            IsBusy = false;
                            return;
                        }
                    }
                    if (f.HZ_Zone != ZoneToCylceCount.HZ_Zone)
                    {
                        // foundzone is null if the container's zone is not in the zone store, and
                        // the container's own zone code is shown then.
                        var foundzone = (await StoreManager.ZoneStore.GetZoneByString(f.HZ_Zone)).FirstOrDefault();
                        msg = string.Format("Zone Misatch{0}{0}Container's Zone:{0}{1} ({2}){0}{0}Stock Check Zone:{0}{3} ({4})", Environment.NewLine, foundzone?.HZ_Zone ?? f.HZ_Zone, foundzone?.HZ_Description, ZoneToCylceCount.HZ_Zone, ZoneToCylceCount.HZ_Description);
                        await Globals.App.MainPage.DisplayAlert("", msg, "Ok");
                    }
                }
                #endregion

                // Units with no detail record are added to this count. Units on a different count
                // (another HZ_CycleCountID) are removed from it first and then added. Units
                // already on this count match neither branch and are skipped.
                var ccd = await StoreManager.CycleCountDetailStore.GetCycleCountForUnit(f.HZ_Unit);
                if (ccd.Count() <= 0)
                {
                    UnitsCountedForZone.Add(f);
                    // Adding and then taking one entry per HZ_Unit keeps the list free of
                    // duplicates. ReplaceRange then publishes the result as one change.
                    List<Storage_Xref_Waste> counted = UnitsCountedForZone.DistinctBy(x => x.HZ_Unit).ToList();
                    UnitsCountedForZone.ReplaceRange(counted);

                    ExecuteAddUnitToCycleCount(f);

                }
                else if (ccd.FirstOrDefault().HZ_CycleCountID != CycleCountHeader.HZ_CycleCountID)
                {
                    ExecuteRemoveUnitFromCycleCount(f);
                    UnitsCountedForZone.Add(f);
                    List<Storage_Xref_Waste> counted = UnitsCountedForZone.DistinctBy(x => x.HZ_Unit).ToList();
                    UnitsCountedForZone.ReplaceRange(counted);

                    ExecuteAddUnitToCycleCount(f);
                }
            }

            // Regroups once after the loop rather than per unit, so a large batch rebuilds the
            // grouped views only once.
            SortUnits();
            IsBusy = false;
        }

        #endregion
    }
}
