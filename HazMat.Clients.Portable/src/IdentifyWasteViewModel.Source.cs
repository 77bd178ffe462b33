/*
 * Handles the source side of waste identification: blanking the storage unit display, reading
 * applet parameters, and loading the tracked items and audit history for one storage unit.
 * ClearLists empties the shared collections and raises change notifications so that bound captions
 * and values refresh. The two load commands hand their force flag to the class's search methods.
 * getTrackingidsByStorageUnit builds display rows by joining tracking records to waste profiles,
 * hazard classes and UN images. getSystemHistory swaps activity codes for their descriptions and
 * sorts the records newest first.
 */
namespace HazMat.Clients.Portable
{
    using System;
    using System.Linq;
    using System.Collections.Generic;
    using MvvmHelpers;
    using Xamarin.Forms;
    using HazMat.DataObjects.HelperObjects;
    using HazMat.DataObjects;
    using HazMat.DataStore.Abstractions;
    using System.Threading.Tasks;
    using Helpers;

    public partial class IdentifyWasteViewModel : ViewModelBase
    {
        /// <summary>
        /// Empties all three collections and nulls both unit fields before raising notifications,
        /// so that any binding that re-reads a caption or value sees the cleared state.
        /// </summary>
        public void ClearLists()
        {
            TrackedObjects.Clear();
            TrackedObjectsGrouped.Clear();
            StorageUnitHistory.Clear();
            StorageUnit = null;
            StorageUnitObject = null;
            // Each caption and value name is raised one by one by string, so a renamed property
            // must be renamed here too or its label will keep its old text.
            base.OnPropertyChanged("Caption_UnitID");
            base.OnPropertyChanged("Value_UnitID");
            base.OnPropertyChanged("Caption_UnitType");
            base.OnPropertyChanged("Value_UnitType");
            base.OnPropertyChanged("Caption_Site");
            base.OnPropertyChanged("Value_Site");
            base.OnPropertyChanged("Caption_Zone");
            base.OnPropertyChanged("Value_Zone");
            base.OnPropertyChanged("Caption_Location");
            base.OnPropertyChanged("Value_Location");
            base.OnPropertyChanged("Caption_TopHazard");
            base.OnPropertyChanged("Value_TopHazard");
            base.OnPropertyChanged("Caption_LastWaste");
            base.OnPropertyChanged("Value_LastWaste");
            base.OnPropertyChanged("Caption_CleanYN");
            base.OnPropertyChanged("Value_CleanYN");
            base.OnPropertyChanged("Caption_DisposalRoute");
            base.OnPropertyChanged("Value_DisposalRoute");
            base.OnPropertyChanged("Caption_TotalQty");
            base.OnPropertyChanged("Value_TotalQty");
            base.OnPropertyChanged("GPS");
            base.OnPropertyChanged("GPSVisible");
            base.OnPropertyChanged("Caption_DateTimeCreated");
            base.OnPropertyChanged("Value_DateTimeCreated");
            base.OnPropertyChanged("Caption_DateTimeOldest");
            base.OnPropertyChanged("Value_DateTimeOldest");
            base.OnPropertyChanged("Caption_DateTimeCleaned");
            base.OnPropertyChanged("Value_DateTimeCleaned");
            base.OnPropertyChanged("Caption_DateTimeActive");
            base.OnPropertyChanged("Value_DateTimeActive");
            base.OnPropertyChanged("Caption_DateTimeLastSeen");
            base.OnPropertyChanged("Value_DateTimeLastSeen");
            base.OnPropertyChanged("Caption_DateTimeCompliance");
            base.OnPropertyChanged("Value_DateTimeCompliance");
        }

        /// <summary>
        /// Only PROMPTTRACKINGID has an effect, and any other parameter name falls to the default
        /// and is ignored. The name is trimmed first, so a padded name such as "PROMPTTRACKINGID "
        /// still matches.
        /// </summary>
        void SetParams(List<HZP_MobileMenusAppletDetails> appParams)
        {
            foreach (HZP_MobileMenusAppletDetails AppParamItem in appParams)
            {

                string ParmName = AppParamItem.HZ_ParamName.Trim();
                switch (ParmName)
                {
                    case "PROMPTTRACKINGID":

                        // The match is exact and case-sensitive after trimming: "YES" sets true,
                        // while "yes", "Y" or an empty value all set false.
                        if (AppParamItem.HZ_ParamValue.Trim() == "YES")
                        {
                            PromptTrackingID = true;

                        }
                        else
                        {
                            PromptTrackingID = false;
                        }
                        break;
                    default:

                        break;

                }

            }
        }


        #region -- Source
        #region -- Public properties --

        /// <summary>
        /// These are plain auto-properties and raise no change notification, so a binding will not
        /// see later assignments.
        /// </summary>
        public string SourceFilter { get; set; }
        public string TargetFilter { get; set; }

        #endregion

        #region -- Commands --

        /// <summary>
        /// Both collections are grouped from the same TrackedObjects, so after this call the copy
        /// holds the same groups as TrackedObjectsGrouped.
        /// </summary>
        void SortSourceUnits()
        {
            TrackedObjectsGrouped.ReplaceRange(StorageUnitExtensions.FilterAndGroupByWaste(TrackedObjects));

            TrackedObjectsGroupedCopy.ReplaceRange(StorageUnitExtensions.FilterAndGroupByWaste(TrackedObjects));
        }

        /// <summary>
        /// SetProperty stores the value and raises a notification only when the new value differs
        /// from the old one.
        /// </summary>
        public bool NoSourceFound
        {
            get { return noSourceFound; }
            set { SetProperty(ref noSourceFound, value); }
        }

        public string NoSourceFoundMessage
        {
            get { return noSourceFoundMessage; }
            set { SetProperty(ref noSourceFoundMessage, value); }
        }

        /// <summary>
        /// The command is built on first access and cached in its field, so every caller gets the
        /// same instance. The bool parameter is passed through as the force flag.
        /// </summary>
        public System.Windows.Input.ICommand LoadSourceTrackingidsCommand =>
            loadSourceTrackingidsCommand ??
            (loadSourceTrackingidsCommand = new Command<bool>(async (force) => await ExecuteLoadSourceTrackingidsAsync(force)));

        async Task<bool> ExecuteLoadSourceTrackingidsAsync(bool force = false)
        {

            return await SearchTabSourcesExecuteAsync(force);
        }

        /// <summary>
        /// Works like the command above but runs the container search instead of the source search.
        /// </summary>
        public System.Windows.Input.ICommand LoadSourceTrackingidCommand =>
            loadSourceTrackingidCommand ??
            (loadSourceTrackingidCommand = new Command<bool>(async (force) => await ExecuteLoadSourceTrackingidAsync(force)));

        async Task<bool> ExecuteLoadSourceTrackingidAsync(bool force = false)
        {
            return await SearchTabSourceContainersExecuteAsync(force);
        }
        #endregion

        #region -- Private helpers --

        /// <summary>
        /// The tracked items in the unit, a row each with its waste's description, hazard class
        /// and image, and its quantity with its unit of measure.
        /// </summary>
        async Task<IEnumerable<Storage_Xref_Waste>> getTrackingidsByStorageUnit(bool force, Storage_Xref_Waste unit)
        {
            // A null unit returns an empty list and makes no store call.
            if (unit == null)
                return new List<Storage_Xref_Waste>();

            // force is passed to the store unchanged.
            var trackingids = await StoreManager.TrackingidStore.GetTrackingidsForStorageUnit(unit.HZ_Unit, force);
            var wastes = new List<HZP_Waste_Master>();
            // Each distinct non-empty waste code is looked up once. For tracking codes A, A, B, ""
            // and null this makes two lookups, A and B. A code with no profile is left out of
            // wastes.
            foreach (string wasteCode in trackingids.Select(t => t.HZ_Waste).Where(w => !string.IsNullOrEmpty(w)).Distinct())
            {
                var profile = await StoreManager.WasteMasterStore.GetItemByWasteCode(wasteCode);
                if (profile != null)
                    wastes.Add(profile);
            }

            // A chain of left outer joins, each kept by DefaultIfEmpty, so every tracking record
            // gives at least one row. Where a waste, hazard class or image is missing, the later
            // keys become empty strings and the joined fields fall back to empty or null.
            return (from t in trackingids
                    join w in wastes on t.HZ_Waste equals w.HZ_Waste into gw
                    from waste in gw.DefaultIfEmpty()
                    join h in UN_Hazard_Classes on (waste == null ? string.Empty : waste.HZ_HazardClass) equals h.HZ_HazardClass into gh
                    from hazard in gh.DefaultIfEmpty()
                    join i in UN_Images on (hazard == null ? string.Empty : hazard.HZ_Imageid) equals i.HZ_Imageid into gi
                    from image in gi.DefaultIfEmpty()
                    select new Storage_Xref_Waste()
                    {
                        // Installation, tracking, waste, shipping and date come from the tracking
                        // record. Unit, site, zone and location come from the unit argument.
                        HZ_InstallationCode = t.HZ_InstallationCode,
                        HZ_Trackingid = t.HZ_Trackingid,
                        HZ_Waste = t.HZ_Waste,
                        HZ_Description = waste == null ? string.Empty : waste.HZ_Description,
                        HZ_HazardClass = waste == null ? string.Empty : waste.HZ_HazardClass,
                        HZ_IsHazardous = waste == null ? null : waste.HZ_IsHazardous,
                        HZ_Unit = unit.HZ_Unit,
                        HZ_Site = unit.HZ_Site,
                        HZ_Zone = unit.HZ_Zone,
                        HZ_Location = unit.HZ_Location,
                        HZ_ShippingID = t.HZ_Shippingid,
                        HZ_OriginalDate = t.HZ_OriginalDate,
                        HZ_UNImage = image == null ? null : image.HZ_UNImage,
                        HZ_Qty = t.HZ_Qty + " " + t.HZ_OriginalUOM,
                        HZ_QtyFigure = t.HZ_Qty,
                        HZ_UOM = t.HZ_OriginalUOM,
                        IsVisible = true
                    }).ToList();
        }

        /// <summary>
        /// Returns the unit's audit records with each activity code shown as its description.
        /// </summary>
        async Task<IEnumerable<HZP_System_History>> getSystemHistory(string Unit)
        {
            var SystemHistory = await StoreManager.SystemHistoryStore.GetStorageUnitHistory(Unit);
            // The activity code list is always fetched with false, unlike the tracking ids, which
            // honour the caller's force flag.
            var SystemActivityCode = await StoreManager.System_Activity_CodesStore.GetItemsAsync(false);
            var det =
                    from record in SystemHistory
                    join SystemActivityCode_ in SystemActivityCode on record.HZ_ActivityCode equals SystemActivityCode_.HZ_ActivityCode
                    into t
                    from b in t.DefaultIfEmpty()
                    select new HZP_System_History
                    {
                        // When an activity code has a matching entry, its description replaces the
                        // code; when it has none, the raw code is kept.
                        HZ_ActivityCode = b != null ? b.HZ_Description : record.HZ_ActivityCode,
                        HZ_AuditID = record.HZ_AuditID,
                        HZ_Comment = record.HZ_Comment,
                        HZ_InUnit = record.HZ_InUnit,
                        HZ_RowCreatedOn = record.HZ_RowCreatedOn,
                        HZ_Site = record.HZ_Site,
                        HZ_SourceObject = record.HZ_SourceObject,
                        HZ_SourceQty = record.HZ_SourceQty,
                        HZ_TargetObject = record.HZ_TargetObject,
                        HZ_TargetQty = record.HZ_TargetQty,
                        HZ_TrackingID = record.HZ_TrackingID
                    };
            // The sort is newest first by creation time. The result is returned as an
            // unmaterialised query, unlike getTrackingidsByStorageUnit, which calls ToList.
            return det.OrderByDescending(t => t.HZ_RowCreatedOn);
        }
        #endregion
        #endregion

    }
}
