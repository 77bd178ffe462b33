/*
 * Holds the storage unit being shown and turns its fields into pairs of localized caption and
 * formatted value strings for binding. Every Caption_ and Value_ property returns an empty string
 * while StorageUnitObject is null, so the labels stay blank until a unit is assigned. The
 * constructor passes navigation to the base class and hands the menu applet parameters to
 * SetParams. Value_TotalQty is worked out from the private status and error-message fields
 * together with TotalQty and UOM. None of these four raise change notifications when they are
 * assigned.
 */
#region Using Directives

using HazMat.DataObjects;

using System.Collections.Generic;
using System;

using System.Text;
using System.Runtime.CompilerServices;
using System.Windows.Input;
using Xamarin.Forms;
using HazMat.DataObjects.HelperObjects;
using MvvmHelpers;
using HazMat.Utils;
using HazMat.DataStore.Abstractions;

using static HazMat.DataObjects.HelperObjects.Enums;

#endregion

namespace HazMat.Clients.Portable
{
    public partial class IdentifyWasteViewModel : ViewModelBase
    {
        /// <summary>
        /// Plain auto-property with no change notification, so a binding keeps the value it first
        /// read until something else raises a notification for it.
        /// </summary>
        public bool PromptTrackingID { get; set; }
        public IdentifyWasteViewModel(INavigation navigation, List<HZP_MobileMenusAppletDetails> appParams)
            : base(navigation)
        {
            // The applet parameter list goes straight to SetParams once the base class has stored
            // the navigation.
            SetParams(appParams);
        }

        private bool noSourceFound;
        private string noSourceFoundMessage;
        private ICommand loadSourceTrackingidsCommand;
        private ICommand loadSourceTrackingidCommand;

        #region Lists and ObservableRangeCollections

        /// <summary>
        /// The lookup lists start out as empty lists rather than null, so reading them before
        /// anything is loaded gives zero items instead of throwing.
        /// </summary>
        private List<HZP_Waste_Master> wasteMasters = new List<HZP_Waste_Master>();
        private List<HZP_Storage_Unit_Types> storageUnitTypes = new List<HZP_Storage_Unit_Types>();
        private List<HZP_Site> sites = new List<HZP_Site>();
        private List<HZP_Zone> zones = new List<HZP_Zone>();
        private List<HZP_UN_Hazard_Classes> UN_Hazard_Classes = new List<HZP_UN_Hazard_Classes>();
        private List<HZT_UN_Images> UN_Images = new List<HZT_UN_Images>();
        private List<HZP_Zone_Types> ZoneTypes = new List<HZP_Zone_Types>();
        private List<HZP_Disposal_Route_Header> DisposalRoutes = new List<HZP_Disposal_Route_Header>();

        /// <summary>
        /// Get-only, so the collection instance never changes and bindings keep the same reference;
        /// only its contents are added to or replaced.
        /// </summary>
        public MvvmHelpers.ObservableRangeCollection<HazMat.DataObjects.Storage_Xref_Waste> TrackedObjects { get; } = new MvvmHelpers.ObservableRangeCollection<HazMat.DataObjects.Storage_Xref_Waste>();
        /// <summary>
        /// Unlike TrackedObjects this has a public setter that raises no notification, so a view
        /// bound to the old instance keeps showing it after a new collection is assigned.
        /// </summary>
        public MvvmHelpers.ObservableRangeCollection<GroupedStorageUnitCollection<string, HazMat.DataObjects.Storage_Xref_Waste>> TrackedObjectsGrouped { get; set; } = new MvvmHelpers.ObservableRangeCollection<GroupedStorageUnitCollection<string, HazMat.DataObjects.Storage_Xref_Waste>>();
        public MvvmHelpers.ObservableRangeCollection<GroupedStorageUnitCollection<string, HazMat.DataObjects.Storage_Xref_Waste>> TrackedObjectsGroupedCopy { get; set; } = new MvvmHelpers.ObservableRangeCollection<GroupedStorageUnitCollection<string, HazMat.DataObjects.Storage_Xref_Waste>>();

        public MvvmHelpers.ObservableRangeCollection<HazMat.DataObjects.HelperObjects.System_History_Records> StorageUnitHistory { get; } = new MvvmHelpers.ObservableRangeCollection<HazMat.DataObjects.HelperObjects.System_History_Records>();
        public MvvmHelpers.ObservableRangeCollection<HZP_Printers> Printers { get; } = new MvvmHelpers.ObservableRangeCollection<HZP_Printers>();
        #endregion//Lists and ObservableRangeCollections 

        #region Properties
        private Storage_Xref_Waste _StorageUnitObject;
        /// <summary>
        /// Every display property below reads this object on each get, so assigning a different
        /// unit is what switches the whole detail view to that unit.
        /// </summary>
        public Storage_Xref_Waste StorageUnitObject
        {
            get
            {
                return _StorageUnitObject;
            }
            set
            {
                // Only the shipped caption and date are raised here; the other Caption_ and Value_
                // properties that read this object are not refreshed by setting it alone.
                if (_StorageUnitObject != value)
                {
                    _StorageUnitObject = value;
                    OnPropertyChanged("IsShipped");
                    OnPropertyChanged("Caption_Shipped");
                    OnPropertyChanged("Value_ShippedDate");
                }
            }
        }

        public string StorageUnit
        {
            get
            {
                return _StorageUnit;
            }
            set
            {
                // A notification is raised only when the text really changes; assigning the same
                // string again does nothing.
                if (_StorageUnit != value)
                {
                    _StorageUnit = value;
                    OnPropertyChanged(nameof(StorageUnit));
                }
            }
        }
        private string _StorageUnit;
        public int SearchSelectorIndex
        {
            get
            {
                return _SearchSelectorIndex;
            }
            set
            {
                if (_SearchSelectorIndex != value)
                {
                    _SearchSelectorIndex = value;
                }
                // This sits outside the if, so it fires on every set, even when the same index is
                // assigned again, unlike StorageUnit.
                OnPropertyChanged(nameof(SearchSelectorIndex));
            }
        }
        private int _SearchSelectorIndex;
        #region Props for Displaying Storage Unit Details.
        /// <summary>
        /// Each caption is the localized key followed by ": ", so a missing translation changes
        /// only the label and not the separator.
        /// </summary>
        public string Caption_Site => StorageUnitObject == null ? "" : Localize.GetString("Site", "") + ": ";
        public string Value_Site
        {
            get
            {
                if (StorageUnitObject == null) return "";
                // The comparison ignores case and surrounding spaces, and a unit must have both a
                // site and a site description because ToUpper is called on each. For site "ms "
                // with description "MS" the raw site "ms " is returned; for site "MS" with
                // description "Main Store" the result is "Main Store (MS)".
                if (StorageUnitObject.HZ_Site.ToUpper().Trim() == StorageUnitObject.HZ_SiteDescription.ToUpper().Trim())
                    return StorageUnitObject.HZ_Site; //This here is to prevent SITE (SITE) 
                else
                    return StorageUnitObject.HZ_SiteDescription + " (" + StorageUnitObject.HZ_Site + ")";
            }
        }
        public string Caption_Zone => StorageUnitObject == null ? "" : Localize.GetString("Zone", "") + ": ";
        public string Value_Zone
        {
            get
            {
                if (StorageUnitObject == null) return "";
                // Follows the same rule as Value_Site, so the zone code and zone description must
                // both be present once a unit is set.
                if (StorageUnitObject.HZ_Zone.ToUpper().Trim() == StorageUnitObject.HZ_ZoneDescription.ToUpper().Trim())
                    return StorageUnitObject.HZ_Zone; //This to prevent "ZONE (ZONE)"
                else
                    return StorageUnitObject.HZ_ZoneDescription + " (" + StorageUnitObject.HZ_Zone + ")";
            }
        }
        public string Caption_Location => StorageUnitObject == null ? "" : Localize.GetString("Location", "") + ": ";
        public string Value_Location => StorageUnitObject == null ? "" : StorageUnitObject.HZ_Location;
        public string Caption_UnitID => StorageUnitObject == null ? "" : Localize.GetString("UnitID", "") + ": ";
        public string Value_UnitID => StorageUnitObject == null ? "" : StorageUnitObject.HZ_Unit;
        /// <summary>
        /// Caption_Shipped and Value_ShippedDate both depend on this, which is why the
        /// StorageUnitObject setter raises all three together.
        /// </summary>
        public bool IsShipped => StorageUnitObject == null ? false : StorageUnitObject.HZ_DateTimeShipped.HasValue;
        public string Caption_Shipped => IsShipped ? Localize.GetString("Shipped", "") + ": " : "";
        /// <summary>
        /// Shows day, abbreviated month name and four-digit year, then two spaces and a 24-hour
        /// time; the month name follows the current culture.
        /// </summary>
        public string Value_ShippedDate => IsShipped ? StorageUnitObject.HZ_DateTimeShipped.Value.ToString("dd-MMM-yyyy  HH:mm") : "";
        public string Caption_UnitType => StorageUnitObject == null ? "" : Localize.GetString("Unit_Type", "") + ": ";
        public string Value_UnitType => StorageUnitObject == null ? "" : StorageUnitObject.HZ_UnitDescription;
        public string Caption_TopHazard => StorageUnitObject == null ? "" : Localize.GetString("Top_Hazard", "") + ": ";
        public string Value_TopHazard => StorageUnitObject == null ? "" : StorageUnitObject.HZ_TopHazard;
        public string Caption_LastWaste => StorageUnitObject == null ? "" : Localize.GetString("Last_Waste", "") + ": ";
        /// <summary>
        /// Gives "description (code)" with no duplicate check, unlike site and zone, so matching
        /// values appear twice.
        /// </summary>
        public string Value_LastWaste => StorageUnitObject == null ? "" : StorageUnitObject.HZ_Description + " (" + StorageUnitObject.HZ_Waste + ")";

        public string GPS => StorageUnitObject == null ? "" : StorageUnitObject.HZ_GPS;
        /// <summary>
        /// True as soon as any unit is set, even when HZ_GPS is empty.
        /// </summary>
        public bool GPSVisible => StorageUnitObject == null ? false : true;
        /// <summary>
        /// This caption uses the key "Clean:" and appends only a space, not the ": " used by the
        /// other captions.
        /// </summary>
        public string Caption_CleanYN => StorageUnitObject == null ? "" : Localize.GetString("Clean:", "") + " ";
        public string Value_CleanYN
        {
            get
            {
                if (StorageUnitObject == null) return "";
                // The match is exact and case-sensitive, so "y", "N " or null all fall through to
                // the NA text.
                if (StorageUnitObject.HZ_Clean == "Y")
                    return Localize.GetString("Yes", "");
                else if (StorageUnitObject.HZ_Clean == "N")
                    return Localize.GetString("No", "");
                else
                    return Localize.GetString("NA", "");
            }
        }
        public string Caption_DisposalRoute => StorageUnitObject == null ? "" : Localize.GetString("Disposal_Route", "") + ": ";
        public string Value_DisposalRoute
        {
            get
            {
                if (StorageUnitObject == null) return "";
                return StorageUnitObject.HZ_DisposalRoute;
            }
        }
        public string Caption_DateTimeCreated => StorageUnitObject == null ? "" : Localize.GetString("Date_Created", "") + ": ";
        public string Value_DateTimeCreated
        {
            get
            {
                if (StorageUnitObject == null) return "";
                // Only the date is shown here, with no time; a missing value shows the localized
                // NA text instead of an empty string.
                if (StorageUnitObject.HZ_DateTimeCreated.HasValue)
                    return StorageUnitObject.HZ_DateTimeCreated.Value.ToString("dd MMM yyyy");
                else
                    return Localize.GetString("NA", "");
            }
        }
        public string Caption_DateTimeOldest => StorageUnitObject == null ? "" : Localize.GetString("Oldest_Item", "") + ": ";
        public string Value_DateTimeOldest
        {
            get
            {
                if (StorageUnitObject == null) return "";
                if (StorageUnitObject.HZ_DateTimeOldest.HasValue)
                    return StorageUnitObject.HZ_DateTimeOldest.Value.ToString("dd MMM yyyy");
                else
                    return Localize.GetString("NA", "");
            }
        }
        public string Caption_DateTimeCleaned => StorageUnitObject == null ? "" : Localize.GetString("Last_Cleaned", "") + ": ";
        public string Value_DateTimeCleaned
        {
            get
            {
                if (StorageUnitObject == null) return "";
                if (StorageUnitObject.HZ_DateTimeCleaned.HasValue)
                    return StorageUnitObject.HZ_DateTimeCleaned.Value.ToString("dd MMM yyyy");
                else
                    return Localize.GetString("NA", "");
            }
        }
        public string Caption_DateTimeActive => StorageUnitObject == null ? "" : Localize.GetString("Date_Active", "") + ": ";
        public string Value_DateTimeActive
        {
            get
            {
                if (StorageUnitObject == null) return "";
                if (StorageUnitObject.HZ_DateTimeActive.HasValue)
                    return StorageUnitObject.HZ_DateTimeActive.Value.ToString("dd MMM yyyy");
                else
                    return Localize.GetString("NA", "");
            }
        }
        public string Caption_DateTimeLastSeen => StorageUnitObject == null ? "" : Localize.GetString("Date_Last_Seen", "") + ": ";
        public string Value_DateTimeLastSeen
        {
            get
            {
                if (StorageUnitObject == null) return "";
                if (StorageUnitObject.HZ_DateTimeLastSeen.HasValue)
                    return StorageUnitObject.HZ_DateTimeLastSeen.Value.ToString("dd MMM yyyy");
                else
                    return Localize.GetString("NA", "");
            }
        }
        public string Caption_DateTimeCompliance => StorageUnitObject == null ? "" : Localize.GetString("Compliance_Date", "") + ": ";
        public string Value_DateTimeCompliance
        {
            get
            {
                if (StorageUnitObject == null) return "";
                if (StorageUnitObject.HZ_DateTimeCompliance.HasValue)
                    return StorageUnitObject.HZ_DateTimeCompliance.Value.ToString("dd MMM yyyy");
                else
                    return Localize.GetString("NA", "");
            }
        }
        #endregion//Props for Displaying Storage Unit Details.
        #region Total Weight Props
        /// <summary>
        /// When this holds any text that is not whitespace, it is shown in place of the quantity,
        /// whatever the status.
        /// </summary>
        private string _ErrorMsgTotalQtyInUnit = "";
        /// <summary>
        /// Starts as ContainsNoTrackedItem, so a unit assigned before any evaluation shows "EMPTY".
        /// </summary>
        private eUnitWasteQuantifiedStatus _QuantifiedStatusOfWasteInUnit = eUnitWasteQuantifiedStatus.ContainsNoTrackedItem;
        /// <summary>
        /// Assigning this raises no notification, so a bound Value_TotalQty does not refresh on its
        /// own.
        /// </summary>
        public decimal TotalQty { get; set; }
        /// <summary>
        /// Must be non-null when the status is Quantified, because that case calls ToLower on it.
        /// </summary>
        private string UOM { get; set; }
        public string Caption_TotalQty => StorageUnitObject == null ? "" : Localize.GetString("Quantity_In_Unit", "") + ": ";
        public string Value_TotalQty
        {
            get
            {
                if (StorageUnitObject == null) return "";
                // The error message is checked before the status and wins over it.
                if (!string.IsNullOrWhiteSpace(_ErrorMsgTotalQtyInUnit)) return _ErrorMsgTotalQtyInUnit;

                switch (_QuantifiedStatusOfWasteInUnit)
                {
                    case eUnitWasteQuantifiedStatus.ContainsBothQuantifiedAndUnquantified:
                        // These status texts are fixed English strings, not looked up through
                        // Localize like the captions are.
                        return "Contains both [Quantified] & [Unquantified] Waste Items.";
                    case eUnitWasteQuantifiedStatus.ContainsNoTrackedItem:
                        return "EMPTY";
                    case eUnitWasteQuantifiedStatus.Error:
                        return "Error Evaluating Quantified Status of Waste in Unit";
                    case eUnitWasteQuantifiedStatus.Quantified:
                        // For TotalQty 1234.5 and UOM "KG" this gives "1,234.50 kg", with the
                        // group separator following the current culture. The UnQuantified case
                        // below keeps the unit's case and gives "1,234.50 KG".
                        return TotalQty.ToString("N2") + " " + UOM.ToLower();
                    case eUnitWasteQuantifiedStatus.UnQuantified:
                        return TotalQty.ToString("N2") + " " + UOM;
                    // Any unlisted status falls through to an empty value.
                    default:
                        return "";
                }

            }
        }
        #endregion //Total Weight Props
        #endregion //Properties
    }
}
