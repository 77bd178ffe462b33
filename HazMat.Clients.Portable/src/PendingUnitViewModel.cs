/*
 * Backs a screen that accepts or rejects pending storage units, holding the user's choices
 * (disposal route, target zone, batch, drum and consignment numbers, comment) in a
 * PendingUnitObject that the bound properties read and write through. Menu applet parameters set
 * that object's display and edit flags at construction. Choosing a disposal route refills the zone
 * list with only the zones that route lists and clears the chosen zone. Accept and reject walk the
 * same pending-unit list and write each unit through the StoreManager stores, raising
 * TransactionInProgress for the duration and returning null on success or the unit that stopped
 * the run. SyncUpdates can then push the changed stores.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.Linq;
using System.ComponentModel;
using System.Threading.Tasks;
using MvvmHelpers;
using Xamarin.Forms;
using Plugin.Geolocator;
using Plugin.Geolocator.Abstractions;
using HazMat.DataObjects;
using HazMat.DataObjects.HelperObjects;
using HazMat.Utils.Helpers;
using HazMatDLL;


namespace HazMat.Clients.Portable
{
    public class PendingUnitViewModel : ViewModelBase
    {
        #region Public Fields

        /// <summary>
        /// Single holder of all screen state; every bound property below reads and writes this
        /// object, so replacing it would reset the screen without raising property notifications.
        /// </summary>
        public PendingUnitObject oPendingUnit;
        /// <summary>
        /// Initialised to false and passed to the store reads below, so those reads use whatever
        /// each store does when no refresh is forced.
        /// </summary>
        bool forceRefresh = false;
        /// <summary>
        /// True only while accept or reject is running; both reset it in a finally block, so it
        /// also clears after an early return or an exception.
        /// </summary>
        public bool TransactionInProgress = false;       
        #endregion

        #region Observable Collections

        /// <summary>
        /// Private cache of unit types, loaded once by acceptSpecifiedPendingUnits and searched
        /// there for tare and load-limit details.
        /// </summary>
        ObservableRangeCollection<HZP_Storage_Unit_Types> UnitTypes { get; } = new ObservableRangeCollection<HZP_Storage_Unit_Types>();
        /// <summary>
        /// Either the zones of the chosen disposal route or, when setTargetZoneByString finds it
        /// empty, every zone in the store.
        /// </summary>
        public ObservableRangeCollection<HZP_Zone> Zones { get; } = new ObservableRangeCollection<HZP_Zone>();           
        /// <summary>
        /// Loaded once; PopulateDisposalRouteHeaders does nothing while it holds items.
        /// </summary>
        public ObservableRangeCollection<HZP_Disposal_Route_Header> DisposalRouteHeaders { get; } = new ObservableRangeCollection<HZP_Disposal_Route_Header>();
        public ObservableRangeCollection<HZP_Batch_Info> Batches { get; } = new ObservableRangeCollection<HZP_Batch_Info>();

        #endregion

        /// <summary>
        /// Shared scratch text for the history comment and the messages shown to the user; each use
        /// overwrites it.
        /// </summary>
        private String msg = "";
        



        /// <summary>
        /// Flags from appParams are applied to the fresh PendingUnitObject, so they take effect
        /// before any binding reads it.
        /// </summary>
        public PendingUnitViewModel(INavigation navigation, List<HZP_MobileMenusAppletDetails> appParams)
            : base(navigation)
        {
            oPendingUnit = new PendingUnitObject();
            SetParams(appParams);
        }




        /// <summary>
        /// Called without await from the disposalRouteObject setter, so Zones fills after that
        /// setter has returned.
        /// </summary>
        public async void PopulateZonesForDisposalRoute()
        {
            // The previous target zone may not belong to the new route, so it is cleared before
            // the list is rebuilt; with no route the list stays empty.
            targetZoneObject = null;
            Zones.Clear();

            if (disposalRouteObject == null)
            {
                return;
            }        

            // get the site and zone columns from the disposal route detail table
            var zones = await StoreManager.ZoneStore.GetItemsAsync();
            // Only the detail rows for the chosen route are read; these decide which zones survive
            // the join.
            var disposalRouteDetails = await StoreManager.Disposal_Route_DetailStore.GetForDisposalRouteID(disposalRouteObject.HZ_RouteID);

            // GroupJoin then SelectMany over each group acts as an inner join on site and zone
            // together, and a zone appears once per matching detail row. Example: zone (S1, Z1)
            // with two detail rows for S1/Z1 yields two entries, and a zone with no row is
            // dropped.
            var result = zones
                    .GroupJoin(disposalRouteDetails, zone => new { zone.HZ_Site, zone.HZ_Zone },
                                                     disposalRouteDetail => new { disposalRouteDetail.HZ_Site, disposalRouteDetail.HZ_Zone }, 
                                                    (zone, zdrd) => new
                                                    {
                                                        zone,
                                                        zdrd
                                                    })
                            .SelectMany(b => b.zdrd, (b, sub) => b.zone);

            // ReplaceRange swaps the whole list in one step, so bound pickers see a single change
            // instead of one per zone.
            Zones.ReplaceRange(result);
        }


        public async void PopulateDisposalRouteHeaders()
        {
            if (DisposalRouteHeaders.Count <= 0)
            {
                var items = await StoreManager.Disposal_Route_HeaderStore.GetItemsAsync(forceRefresh);
                DisposalRouteHeaders.ReplaceRange(items);
            }
        }

        /// <summary>
        /// Reloads when refresh is true or the list is empty, and always returns true, so the
        /// result only signals that loading finished.
        /// </summary>
        public async Task<bool> PopulateBatches(bool refresh = false)
        {
            if (refresh || Batches.Count <= 0)
            {
                // The refresh argument only decides whether to reload; the store itself is still
                // called with the forceRefresh field.
                var items = await StoreManager.Batch_InfoStore.GetItemsAsync(forceRefresh);
                Batches.ReplaceRange(items);
            }

            return true;
        }


        /// <summary>
        /// Parameter names must match a case label exactly after trimming, and names with no label
        /// are ignored. Values are trimmed and compared in upper case, so "yes " or "Yes" give true
        /// and any other value gives false; a repeated name leaves the last value.
        /// </summary>
        private void SetParams(List<HZP_MobileMenusAppletDetails> appParams)
        {
            foreach (var param in appParams)
            {
                switch(param.HZ_ParamName.Trim())
                {
                    case "Display_DrumNo":
                        oPendingUnit.PARAM_display_DrumNo = param.HZ_ParamValue.ToUpper().Trim() == "YES" ? true : false;
                        break;
                    case "AllowEdit_DrumNo":
                        oPendingUnit.PARAM_allowEdit_DrumNo = param.HZ_ParamValue.ToUpper().Trim() == "YES" ? true : false;
                        break;
                    case "Display_ConsignmentNo":
                        oPendingUnit.PARAM_display_ConsignmentNo = param.HZ_ParamValue.ToUpper().Trim() == "YES" ? true : false;
                        break;
                    case "AllowEdit_ConsignmentNo":
                        oPendingUnit.PARAM_allowEdit_ConsignmentNo = param.HZ_ParamValue.ToUpper().Trim() == "YES" ? true : false;
                        break;
                    case "Display_DisposalRoute":
                        oPendingUnit.PARAM_display_DisposalRoute = param.HZ_ParamValue.ToUpper().Trim() == "YES" ? true : false;
                        break;
                    case "AllowEdit_DisposalRoute":
                        oPendingUnit.PARAM_allowEdit_DisposalRoute = param.HZ_ParamValue.ToUpper().Trim() == "YES" ? true : false;
                        break;
                    case "Display_UploadButton":
                        oPendingUnit.PARAM_display_UploadButton = param.HZ_ParamValue.ToUpper().Trim() == "YES" ? true : false;
                        break;
                    case "Display_BatchPicker":
                        oPendingUnit.PARAM_display_BatchPicker = param.HZ_ParamValue.ToUpper().Trim() == "YES" ? true : false;
                        break;
                    case "AllowCreate_Batch":
                        oPendingUnit.PARAM_allowCreate_Batch = param.HZ_ParamValue.ToUpper().Trim() == "YES" ? true : false;
                        break;
                }            
            }                

        }

        /// <summary>
        /// Fills Zones with every zone if it is empty, so after a route has filtered the list only
        /// that route's zones can match.
        /// </summary>
        public async Task<bool> setTargetZoneByString(string zone)
        {
            if (Zones.Count <= 0)
            {
                var items = await StoreManager.ZoneStore.GetItemsAsync();
                Zones.ReplaceRange(items);
            }

            // Stored zone names are trimmed and uppercased but the argument is only uppercased, so
            // it must be passed without surrounding spaces. Example: "z1" matches a stored "Z1 ".
            // On no match targetZoneObject becomes null and false is returned.
            targetZoneObject = Zones.Where(z => z.HZ_Zone.ToUpper().Trim() == zone.ToUpper()).FirstOrDefault();

            if (targetZoneObject == null)
                return false;

            return true;
        }





     

        //
        // Pending Unit object properties 
        //
        public HZP_Zone targetZoneObject
        {
            get { return oPendingUnit.targetZoneObject; }
            // Setters here compare before writing, so assigning the same value raises no property
            // change.
            set
            {
                if (oPendingUnit.targetZoneObject != value)
                {
                    oPendingUnit.targetZoneObject = value;
                    OnPropertyChanged("targetZoneObject");
                }
            }
        }

        public HZP_Disposal_Route_Header disposalRouteObject
        {
            get { return oPendingUnit.disposalRouteObject; }
            // A new route also starts the zone rebuild, which clears targetZoneObject.
            set
            {
                if (oPendingUnit.disposalRouteObject != value)
                {
                    oPendingUnit.disposalRouteObject = value;
                    OnPropertyChanged("disposalRouteObject");
                    PopulateZonesForDisposalRoute();
                }
            }
        }

        public HZP_Batch_Info batchInfoObject
        {
            get { return oPendingUnit.batchInfoObject; }
            set
            {
                if (oPendingUnit.batchInfoObject != value)
                {
                    oPendingUnit.batchInfoObject = value;
                    OnPropertyChanged("batchInfoObject");
                }
            }
        }

        public string pendingUnitID
        {
            get { return oPendingUnit.pendingUnitID; }
            // Comparison is by reference for objects and by value for strings; only a real change
            // is written and notified.
            set
            {
                if (oPendingUnit.pendingUnitID != value)
                {
                    oPendingUnit.pendingUnitID = value;
                    OnPropertyChanged("pendingUnitID");
                }
            }
        }
        public string drumNo
        {
            get { return oPendingUnit.drumNo; }
            set
            {
                if (oPendingUnit.drumNo != value)
                {
                    oPendingUnit.drumNo = value;
                    OnPropertyChanged("drumNo");
                }
            }
        }
        public string consignmentNo
        {
            get { return oPendingUnit.consignmentNo; }
            set
            {
                if (oPendingUnit.consignmentNo != value)
                {
                    oPendingUnit.consignmentNo = value;
                    OnPropertyChanged("consignmentNo");
                }
            }
        }
        /// <summary>
        /// Setting a pending unit copies its drum and consignment numbers into drumNo and
        /// consignmentNo through their setters, which raise their own notifications; null clears
        /// both. Later edits to drumNo do not flow back into this object.
        /// </summary>
        public HZP_Storage_Unit_Pending pendingUnitObject
        {
            get
            {
                return oPendingUnit.pendingUnitObject;
            }
            set
            {
                if (oPendingUnit.pendingUnitObject != value)
                {
                    oPendingUnit.pendingUnitObject = value;
                    // Checked after the write, so this is the same as testing value for null.
                    if (oPendingUnit.pendingUnitObject == null)
                    {
                        drumNo = null;
                        consignmentNo = null;
                    }
                    else
                    {
                        drumNo = value.HZ_DrumNo;
                        consignmentNo = value.HZ_ConsignmentNoteNo;
                    }                   
                }
               
            }
        }

        /// <summary>
        /// Read-only here: the list comes from oPendingUnit, and accept and reject iterate it unit
        /// by unit.
        /// </summary>
        public List<HZP_Storage_Unit_Pending> listPendingUnitObjects
        {
            get { return oPendingUnit.listPendingUnitObjects; }
        }



        /// <summary>
        /// Sets the properties to populate the create storage unit screen
        /// </summary>
        /// <param name="unitID"></param>
        public async Task<bool> setPendingUnitByUnitID(string unitID)
        {
            // The store result is cast to a List and its first item taken; when nothing is found
            // pendingUnitObject becomes null and the drum and consignment fields are cleared.
            var pendingUnit = await StoreManager.StorageUnitPendingStore.GetPendingUnitsByUnitID(forceRefresh, unitID);

            //
            // store the pending unit. Please note that we only expect
            // one object back
            // 
            pendingUnitObject = (pendingUnit as List<HZP_Storage_Unit_Pending>).FirstOrDefault();

            if (pendingUnitObject == null)
                return false;

            return true;
        }

        public async Task<bool> unitHasBeenAccepted(string unitID)
        {
            // A unit counts as accepted when the storage unit store returns at least one row for
            // it.
            var result = await StoreManager.StorageUnitStore.GetStorageUnitsByUnit(forceRefresh, unitID, false);

            if ((result as List<HZP_Storage_Units>).FirstOrDefault() == null)                           
                return false;

            return true;
        }

        public async Task<bool> unitHasBeenRejected(string unitID)
        {
            // A unit counts as rejected when the rejected unit store returns at least one row for
            // it.
            var result = await StoreManager.StorageUnitRejectedStore.GetRejectedUnitsByUnitID(forceRefresh, unitID);

            if ((result as List<HZP_Storage_Unit_Rejected>).FirstOrDefault() == null)
                return false;

            return true;
        }

        /// <summary>
        /// Match on HZ_Unit is exact and case-sensitive; a null list means nothing has been
        /// specified yet, so false.
        /// </summary>
        public bool unitHasBeenSpecifiedAlready(string unitID)
        {
            if (oPendingUnit.listPendingUnitObjects != null && oPendingUnit.listPendingUnitObjects.Any(pu => pu.HZ_Unit == unitID))
            {
                return true;
            }
            else
            {
                return false;
            }           
        }


        public string UserComment
        {
            get { return oPendingUnit.UserComment; }
            set
            {
                if (oPendingUnit.UserComment != value)
                {
                    oPendingUnit.UserComment = value;
                    OnPropertyChanged("UserComment");
                }
            }
        }



        /// <summary>
        /// Only the first matching batch is used; when none is found batchInfoObject is left
        /// unchanged and false is returned.
        /// </summary>
        public async Task<bool> setBatchInfoByBatchNo(string batchNo)
        {
            var batchInfo = (await StoreManager.Batch_InfoStore.GetBatchByBatchNo(batchNo, false)) as List<HZP_Batch_Info>;

            if (batchInfo.FirstOrDefault() != null)
            {
                batchInfoObject = batchInfo.FirstOrDefault();
                return true;
            }
            return false;
        }


        /// <summary>
        /// Returns null when every unit in the list was rejected, otherwise the unit that stopped
        /// the run. Units finished before the stop stay rejected and out of the pending table,
        /// because each is written separately.
        /// </summary>
        public async Task<string> rejectSpecifiedPendingUnits()
        {

            // One timestamp is taken so every unit in the run gets the same rejection date.
            DateTime rejectedDate = DateTime.UtcNow;
            TransactionInProgress = true;
            // Tracks the unit in progress so the exception handler can report it; it stays empty
            // when the exception happens before the first unit, for example when the list is null.
            string currentUnit = String.Empty;

            try
            {
                  foreach (var pendingUnit in oPendingUnit.listPendingUnitObjects)
                        {
                            // The same drum number, consignment number and comment from the screen
                            // are copied onto every rejected unit, while weights, waste and sales
                            // order details come from each pending unit.
                            currentUnit = pendingUnit.HZ_Unit ?? String.Empty;
                            var newSu = new HZP_Storage_Unit_Rejected
                            {
                                HZ_InstallationCode = Globals.user.HZ_InstallationCode,
                                HZ_Unit = pendingUnit.HZ_Unit,
                                HZ_UnitType = pendingUnit.HZ_UnitType,
                                HZ_Waste = pendingUnit.HZ_Waste,
                                HZ_ExpectedWeight = pendingUnit.HZ_ExpectedWeight,
                                HZ_ExpectedUOM = pendingUnit.HZ_ExpectedUOM,
                                HZ_ActualWeight = pendingUnit.HZ_ActualWeight,
                                HZ_ActualUOM = pendingUnit.HZ_ActualUOM,
                                HZ_SalesOrderNo = pendingUnit.HZ_SalesOrderNo,
                                HZ_SalesOrderLineNo = pendingUnit.HZ_SalesOrderLineNo,
                                HZ_DrumNo = oPendingUnit.drumNo,
                                HZ_ConsignmentNoteNo = oPendingUnit.consignmentNo,
                                HZ_DateRejected = rejectedDate,
                                HZ_RejectedBy = Globals.user.HZ_User,
                                HZ_RejectedComment = oPendingUnit.UserComment
                            };

                            // add the rejected unit
                            var insertSuccess = await StoreManager.StorageUnitRejectedStore.InsertAsync(newSu);

                            // if we couldnt add - break
                            if (!insertSuccess)
                                return pendingUnit.HZ_Unit;

                            // remove the rejected unit from the pending table
                            var removeSuccess = await StoreManager.StorageUnitPendingStore.RemoveAsync(pendingUnit);

                            // if we couldnt remove - break
                            if (!removeSuccess)
                                return pendingUnit.HZ_Unit;

                            // Per unit the order is: insert the rejected row, remove the pending
                            // row, then log history. A failed insert or remove returns the unit,
                            // but a failed history insert only warns and the loop goes on.
                            msg = String.Format("(Mobile App) Container ({0}) has been rejected.", pendingUnit.HZ_Unit);

                            // and log
                            var historyRecord = new HZP_System_History
                            {
                                HZ_InstallationCode = Globals.user.HZ_InstallationCode,
                                HZ_ActivityCode = ((Int32)cEnums.eActivityCode.Container_Rejected).ToString(),
                                HZ_Comment = msg,
                                HZ_InUnit = pendingUnit.HZ_Unit,
                                HZ_Site = Globals.user.HZ_Site
                            };

                            // The history activity code is the enum's integer value written as a
                            // string.
                            var historyInsertSuccess = await StoreManager.SystemHistoryStore.InsertAsync(historyRecord);

                            if (!historyInsertSuccess)
                            {
                                msg = String.Format("WARNING - There was an error logging the [Container Rejected] event to the transaction history for the Container ({0}).",
                                                        pendingUnit.HZ_Unit);
                                // The warning is awaited, so the run pauses until the user closes
                                // it before the next unit.
                                await Globals.App.MainPage.DisplayActionSheet("", msg, Localize.GetString("Ok"));
                            }
                    }
              
            }
            catch (Exception ex)
            {
                // As with accept, an exception is displayed and the unit being processed is returned.
                Microsoft.AppCenter.Crashes.Crashes.TrackError(ex);
                // An exception is reported to App Center Crashes and shown to the user before the
                // unit in progress is returned.
                msg = String.Format("Exception within [rejectSpecifiedPendingUnits()]. Ex = {0}", ex.Message);
                await Globals.App.MainPage.DisplayActionSheet("", msg, Localize.GetString("Ok"));
                return currentUnit;
            }
            finally
            {
                // Runs after every return in the try and catch blocks, so the flag never stays
                // set.
                TransactionInProgress = false;
            }

            return null;                // null means that we were successful        
        }



        /// <summary>
        /// Follows the same contract as reject: null means every unit was accepted, and otherwise
        /// the unit that stopped the run is returned. targetZoneObject must be set first, because
        /// its zone is read for every unit and a null there ends in the exception handler.
        /// </summary>
        public async Task<String> acceptSpecifiedPendingUnits()
        {

            // Unit types are loaded once per view model and supply tare, load limit and capacity
            // for each accepted unit.
            if (UnitTypes.Count <= 0)
            {
                var items = await StoreManager.StorageUnitTypeStore.GetItemsAsync(forceRefresh);
                UnitTypes.ReplaceRange(items);
            }




            // Shared by the created, active, last-seen, accepted and tracking dates of every unit
            // in the run.
            DateTime acceptedDate = DateTime.UtcNow;
            TransactionInProgress = true;
            string currentUnit = String.Empty;

            try
            {
                foreach (var pendingUnit in oPendingUnit.listPendingUnitObjects)
                {
                    // Recorded before any lookup so a failure anywhere in this pass reports this
                    // unit.
                    currentUnit = pendingUnit.HZ_Unit ?? String.Empty;

                    // get the unit type details - required for the tare
                    var unitTypeDetail = UnitTypes.Where(u => u.HZ_UnitType.ToUpper().Trim() == pendingUnit.HZ_UnitType.ToUpper()).FirstOrDefault();

                    // A pending unit whose type is unknown is returned without any write; stored
                    // type names are trimmed and uppercased, the pending type only uppercased.
                    if (unitTypeDetail == null)
                    {
                        return pendingUnit.HZ_Unit;
                    }

                    // A type without a tare unit of measure is also refused before any write.
                    if (String.IsNullOrWhiteSpace(unitTypeDetail.HZ_TareUOM))
                    {
                        return pendingUnit.HZ_Unit;
                    }

                        // Each new storage unit starts as needing cleaning, not clean, not
                        // destroyed and not uploaded; the route and lot number are null when no
                        // route or batch is chosen.
                        var newSu = new HZP_Storage_Units
                        {
                            HZ_InstallationCode = Globals.user.HZ_InstallationCode,
                            HZ_Unit = pendingUnit.HZ_Unit,
                            HZ_Site = Globals.user.HZ_Site,
                            HZ_Zone = oPendingUnit.targetZoneObject.HZ_Zone,
                            HZ_UnitType = pendingUnit.HZ_UnitType,
                            HZ_Tare = unitTypeDetail.HZ_Tare,
                            HZ_TareUOM = unitTypeDetail.HZ_TareUOM,
                            HZ_CleaningNeeded = "Y",
                            HZ_Clean = "N",
                            HZ_TopHazard = null,
                            HZ_DateTimeCreated = acceptedDate,
                            HZ_DateTimeActive = acceptedDate,
                            HZ_DateTimeLastSeen = acceptedDate,
                            HZ_PercentLoadLimit = unitTypeDetail.HZ_PercentLoadLimit,
                            HZ_LastWaste = pendingUnit.HZ_Waste,
                            HZ_MaxTrackedItems = unitTypeDetail.HZ_MaxTrackedItems,
                            HZ_MaxQty = unitTypeDetail.HZ_MaxQty,
                            HZ_DisposalRouteid = oPendingUnit.disposalRouteObject?.HZ_RouteID,                  
                            HZ_IsDestroyed_YN = "N",
                            HZ_DateAccepted = acceptedDate,
                            HZ_AcceptedBy = Globals.user.HZ_User,
                            HZ_AcceptedComment = oPendingUnit.UserComment,
                            HZ_SalesOrderNo = pendingUnit.HZ_SalesOrderNo,
                            HZ_SalesOrderLineNo = pendingUnit.HZ_SalesOrderLineNo,
                            HZ_DrumNo = oPendingUnit.drumNo,
                            HZ_ConsignmentNoteNo = oPendingUnit.consignmentNo,
                            HZ_LotNumber = oPendingUnit.batchInfoObject?.HZ_BatchNo,
                            HZ_Uploaded_YN = "N"
                        };

                        // Per unit the order is: insert the storage unit, remove the pending row,
                        // get the next tracking ID, insert the tracking row, then log history. A
                        // failure in the first four returns the unit and keeps the writes already
                        // done for it.
                        var insertSuccess = await StoreManager.StorageUnitStore.InsertAsync(newSu);

                        // if we couldnt add - break
                        if (!insertSuccess)
                            return pendingUnit.HZ_Unit;

                        // remove the accepted unit from the pending table
                        var removeSuccess = await StoreManager.StorageUnitPendingStore.RemoveAsync(pendingUnit);

                        // if we couldnt remove - break
                        if (!removeSuccess)
                            return pendingUnit.HZ_Unit;


                        // and finally add the tracking id, get the qty from
                        // the pending unit
                        var newTrackingIDResult = await cClientNextIDs.NextTrackingID("");

                        // if we couldnt get next id, break
                        if (!newTrackingIDResult.retval.IsValid())
                            return pendingUnit.HZ_Unit;


            
                        // A null actual weight gives zero for both quantities. Example: weight
                        // null and UOM "KG" gives Qty 0, UOM "KG"; with the UOM null as well, only
                        // OriginalUOM falls back to the percentage unit, trimmed and uppercased.
                        var newTrackingid = new HZP_TrackingID
                        {
                            HZ_InstallationCode = Globals.user.HZ_InstallationCode,
                            HZ_Trackingid = newTrackingIDResult.NextID,
                            HZ_Qty = pendingUnit.HZ_ActualWeight ?? 0,
                            HZ_UOM = pendingUnit.HZ_ActualUOM,
                            HZ_OriginalQty = pendingUnit.HZ_ActualWeight ?? 0,
                            HZ_ShippedQty = 0.0m,
                            HZ_OriginalUOM = (pendingUnit.HZ_ActualUOM != null ? pendingUnit.HZ_ActualUOM : Globals.PercentageUom.ToUpper().Trim()),
                            HZ_OriginalDate = acceptedDate,
                            HZ_SiteCreated = Globals.user.HZ_Site,
                            HZ_ZoneCreated = oPendingUnit.targetZoneObject.HZ_Zone,
                            HZ_Waste = pendingUnit.HZ_Waste,
                            HZ_Unit = pendingUnit.HZ_Unit,
                            HZ_DisposalRouteid = oPendingUnit.disposalRouteObject?.HZ_RouteID,                          
                            HZ_DateAccepted = acceptedDate,
                            HZ_AcceptedBy = Globals.user.HZ_User,
                            HZ_AcceptedComment = oPendingUnit.UserComment,
                            HZ_SalesOrderNo = pendingUnit.HZ_SalesOrderNo,
                            HZ_SalesOrderLineNo = pendingUnit.HZ_SalesOrderLineNo,
                            HZ_DrumNo = oPendingUnit.drumNo,
                            HZ_ConsignmentNoteNo = oPendingUnit.consignmentNo,
                            HZ_LotNumber = oPendingUnit.batchInfoObject?.HZ_BatchNo
                    };

                        // Without the tracking row the unit is returned as failed even though it
                        // is already stored and off the pending list.
                        var insertTrackingIdSuccess = await StoreManager.TrackingidStore.InsertAsync(newTrackingid);

                        // if we couldnt add - break
                        if (!insertTrackingIdSuccess)
                            return pendingUnit.HZ_Unit;


                        // log it!
                        msg = String.Format("(Mobile App) Container ({0}) has been accepted.", pendingUnit.HZ_Unit);

                        // Same logging as reject but with the accepted activity code; its failure
                        // only shows a warning.
                        var historyRecord = new HZP_System_History
                        {
                            HZ_InstallationCode = Globals.user.HZ_InstallationCode,
                            HZ_ActivityCode = ((Int32)cEnums.eActivityCode.Container_Accepted).ToString(),
                            HZ_Comment = msg,
                            HZ_InUnit = pendingUnit.HZ_Unit,
                            HZ_Site = Globals.user.HZ_Site
                        };

                        var historyInsertSuccess = await StoreManager.SystemHistoryStore.InsertAsync(historyRecord);

                        if (!historyInsertSuccess)
                        {
                            msg = String.Format("WARNING - There was an error logging the [Container Accepted] event to the transaction history for the Container ({0}).",
                                                    pendingUnit.HZ_Unit);
                            await Globals.App.MainPage.DisplayActionSheet("", msg, Localize.GetString("Ok"));
                        }
                } 
            }
            catch (Exception ex)
            {
                // Exceptions are shown to the user, and the unit being processed is returned so
                // callers do not read it as success.
                Microsoft.AppCenter.Crashes.Crashes.TrackError(ex);
                // Mirrors reject: the exception is tracked, shown, and the unit in progress
                // returned.
                msg = String.Format("Exception within [acceptSpecifiedPendingUnits()]. Ex = {0}", ex.Message);
                await Globals.App.MainPage.DisplayActionSheet("", msg, Localize.GetString("Ok"));
                return currentUnit;
            }
            finally
            {
                TransactionInProgress = false;
            }

            return null;                // null means that we were successful
        }

        /// <summary>
        /// The parameter hides the forceRefresh field, so the caller decides the refresh here.
        /// </summary>
        public async Task<IEnumerable<HZP_Storage_Units>> getStorageUnitsNotUploaded(bool forceRefresh)
        {
           return await StoreManager.StorageUnitStore.GetStorageUnitsNotUploaded(forceRefresh);
        }

        /// <summary>
        /// Syncs only when auto-sync is "Y", and on a cellular connection only when cellular sync
        /// is also "Y". Each store is awaited in turn, next IDs first and tracking IDs last, so one
        /// sync finishes before the next starts.
        /// </summary>
        public async void SyncUpdates()
        {
            var connection = DependencyService.Get<IConnection>();

            if (Globals.AutoSyncAfterTrans_YN == "Y")
            {
                if (Globals.AllowSyncOnCellular_YN != "Y" && connection.ActiveConnectionType() == ConnectionTypes.Cellular)
                    return;

                await StoreManager.Client_NextIDsStore.SyncAsync();

                await StoreManager.StorageUnitPendingStore.SyncAsync();
                await StoreManager.StorageUnitRejectedStore.SyncAsync();
                await StoreManager.StorageUnitStore.SyncAsync();

                await StoreManager.TrackingidStore.SyncAsync();
            }
        }


        /// <summary>
        /// Shows a notice to the user and returns an empty list, so callers get no actions back.
        /// </summary>
        public async Task<List<Msg_Action>> sendToSalesForce()
        {
            var retObj = new List<Msg_Action>();

            await Globals.App.MainPage.DisplayAlert("", "Upload not currently implemented.", Localize.GetString("Ok"));
            return retObj;
        }
    }
}
