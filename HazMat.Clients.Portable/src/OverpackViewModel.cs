/*
 * Presents one target storage unit for overpacking and records which units are added to or removed
 * from it. An OverpackObject, created in the constructor, holds the target code, the target unit
 * record and the allowed-waste setting. Every Caption_ and Value_ pair is computed from
 * IntoUnitObject on each read, and each returns an empty string while no target is set. The filter
 * command fills StorageUnits from the Filter text and then sorts them. OverPack copies the added
 * and removed lists into the OverpackObject and passes it, with Globals.user, to
 * Over_Pack.PackUnits, returning the messages it produces.
 */
using HazMat.DataObjects;
using HazMat.DataObjects.HelperObjects;
using static HazMat.DataObjects.HelperObjects.Enums;
using HazMat.Utils.Helpers;
using MvvmHelpers;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net.Http;
using System.Text;
using System.Threading.Tasks;
using System.Windows.Input;
using Xamarin.Forms;

namespace HazMat.Clients.Portable
{
    public partial class OverpackViewModel : ViewModelBase
    {
        /// <summary>
        /// Every target-unit property reads from and writes to this object. The constructor assigns
        /// it before anything else runs, so the getters can assume it is not null.
        /// </summary>
        public OverpackObject overPackUnits;
        public string IntoUnit
        {
            get
            {
                return overPackUnits.IntoUnit;
            }
            set
            {
                // Comparing first means PropertyChanged is raised only for a real change, so
                // bindings are not refreshed when the same code is assigned again.
                if (overPackUnits.IntoUnit != value)
                {
                    overPackUnits.IntoUnit = value;
                    OnPropertyChanged(nameof(IntoUnit));
                }
            }
        }
        /// <summary>
        /// The Caption_ and Value_ properties below are derived from this record each time they are
        /// read. The setter raises PropertyChanged only under this property's own name.
        /// </summary>
        public Storage_Xref_Waste IntoUnitObject
        {
            get
            {
                return overPackUnits.IntoUnitObject;
            }
            set 
            {
                if (overPackUnits.IntoUnitObject != value)
                {
                    overPackUnits.IntoUnitObject = value;
                    OnPropertyChanged(nameof(IntoUnitObject));
                }
            
            }
        }
        /// <summary>
        /// Each caption is a localized label with ": " added, or an empty string when there is no
        /// target, so an unselected unit shows neither label nor value.
        /// </summary>
        public string Caption_Site
        {
            get
            {
                if (this.IntoUnitObject == null)
                {
                    return "";
                }
                return Localize.GetString("Site", "") + ": ";
            }
        }
        public string Value_Site
        {
            get
            {
                if (this.IntoUnitObject == null)
                {
                    return "";
                }
                else
                {
                    // Code and description are compared after trimming and upper-casing, so
                    // near-duplicates are shown once. For example, site "B1" with description "
                    // b1" returns "B1", while site "B1" with description "Building 1" returns
                    // "Building 1 (B1)". The code is returned untrimmed.
                    if (this.IntoUnitObject.HZ_Site.ToUpper().Trim() == this.IntoUnitObject.HZ_SiteDescription.ToUpper().Trim())
                    {
                        return this.IntoUnitObject.HZ_Site;
                    }
                    else
                    {
                        return this.IntoUnitObject.HZ_SiteDescription + " (" + this.IntoUnitObject.HZ_Site + ")";
                    }
                }



            }

        }
        public string Caption_Zone
        {
            get
            {
                if (this.IntoUnitObject == null)
                {
                    return "";
                }
                return Localize.GetString("Zone", "") + ": ";
            }
        }
        public string Value_Zone
        {
            get
            {
                if (this.IntoUnitObject == null)
                {
                    return "";
                }
                else
                {
                    // The zone uses the same rule as the site: zone "Z2" with description "Yard"
                    // gives "Yard (Z2)", and a description that differs from the code only by case
                    // or padding gives the code alone.
                    if (this.IntoUnitObject.HZ_Zone.ToUpper().Trim() == this.IntoUnitObject.HZ_ZoneDescription.ToUpper().Trim())
                    {
                        return this.IntoUnitObject.HZ_Zone;
                    }
                    else
                    {
                        return this.IntoUnitObject.HZ_ZoneDescription + " (" + this.IntoUnitObject.HZ_Zone + ")";
                    }
                }



            }

        }
        public string Caption_Location
        {
            get
            {
                if (this.IntoUnitObject == null)
                {
                    return "";
                }
                return Localize.GetString("Location", "") + ": ";
            }
        }
        public string Value_Location
        {
            get
            {
                if (this.IntoUnitObject == null)
                {
                    return "";
                }
                else
                {
                    // The location is returned as stored, with no description pairing as the site
                    // and zone have.
                    return this.IntoUnitObject.HZ_Location;
                }
            }
        }
        public string Caption_UnitID
        {
            get
            {
                if (this.IntoUnitObject == null)
                {
                    return "";
                }
                return Localize.GetString("UnitID", "") + ": ";
            }
        }
        public string Value_UnitID
        {
            get
            {
                if (this.IntoUnitObject == null)
                {
                    return "";
                }
                else
                {
                    return this.IntoUnitObject.HZ_Unit;
                }
            }
        }

        public string Caption_UnitType
        {
            get
            {
                if (this.IntoUnitObject == null)
                {
                    return "";
                }
                return Localize.GetString("Unit_Type", "") + ": ";
            }
        }
        public string Value_UnitType
        {
            get
            {
                if (this.IntoUnitObject == null)
                {
                    return "";
                }
                else
                {
                    // The unit type is shown by its description field, not by a code.
                    return this.IntoUnitObject.HZ_UnitDescription;
                }
            }
        }
        public string Caption_TopHazard
        {
            get
            {
                if (this.IntoUnitObject == null)
                {
                    return "";
                }
                return Localize.GetString("Top_Hazard", "") + ": ";
            }
        }
        public string Value_TopHazard
        {
            get
            {
                if (this.IntoUnitObject == null)
                {
                    return "";
                }
                else
                {
                    return this.IntoUnitObject.HZ_TopHazard;
                }
            }
        }
        public string Caption_LastWaste
        {
            get
            {
                if (this.IntoUnitObject == null)
                {
                    return "";
                }
                return Localize.GetString("Last_Waste", "") + ": ";
            }
        }
        public string Value_LastWaste
        {
            get
            {
                if (this.IntoUnitObject == null)
                {
                    return "";
                }
                else
                {
                    // The last waste is shown as its description followed by its code in
                    // parentheses, for example "Solvent (W10)".
                    return this.IntoUnitObject.HZ_Description + " (" + this.IntoUnitObject.HZ_Waste + ")";
                }
            }
        }
        public string GPS
        {
            get
            {

                if (this.IntoUnitObject != null)
                {
                    return this.IntoUnitObject.HZ_GPS;
                }
                return "";
            }
        }
        /// <summary>
        /// Visibility depends only on whether a target unit is set. It stays true even when HZ_GPS
        /// is empty.
        /// </summary>
        public bool GPSVisible
        {
            get
            {
                if (this.IntoUnitObject != null)
                {
                    return true;
                }
                return false;
            }
        }
        public string Caption_CleanYN
        {
            get
            {
                if (this.IntoUnitObject == null)
                {
                    return "";
                }
                // The resource key itself ends with a colon, so only a space is appended, unlike
                // the other captions.
                return Localize.GetString("Clean:", "") + " ";
            }
        }
        public string Value_CleanYN
        {
            get
            {
                if (this.IntoUnitObject == null)
                {
                    return "";
                }

                // The match is exact and case-sensitive: only "Y" maps to Yes and only "N" maps to
                // No. Any other value, including "y", an empty string or null, is shown as the
                // localized NA.
                if (this.IntoUnitObject.HZ_Clean == "Y")
                {
                    return Localize.GetString("Yes", "");
                }
                else if (this.IntoUnitObject.HZ_Clean == "N")
                {
                    return Localize.GetString("No", "");
                }
                else
                {
                    return Localize.GetString("NA", "");
                }

            }
        }
        public string Caption_DisposalRoute
        {
            get
            {
                if (this.IntoUnitObject == null)
                {
                    return "";
                }
                return Localize.GetString("Disposal_Route", "") + ": ";
            }
        }
        public string Value_DisposalRoute
        {
            get
            {
                if (this.IntoUnitObject == null)
                {
                    return "";
                }
                return this.IntoUnitObject.HZ_DisposalRoute;
            }
        }
        public string Caption_DateTimeCreated
        {
            get
            {
                if (this.IntoUnitObject == null)
                {
                    return "";
                }
                return Localize.GetString("Date_Created", "") + ": ";
            }
        }
        public string Value_DateTimeCreated
        {
            get
            {
                if (this.IntoUnitObject == null)
                {
                    return "";
                }

                // Each date value follows this pattern. A set date is formatted as a two-digit
                // day, the abbreviated month name of the current culture and a four-digit year. A
                // missing date shows the localized NA instead.
                if (this.IntoUnitObject.HZ_DateTimeCreated.HasValue)
                {
                    return this.IntoUnitObject.HZ_DateTimeCreated.Value.ToString("dd MMM yyyy");
                }
                else
                {
                    return Localize.GetString("NA", "");
                }
            }
        }
        public string Caption_DateTimeOldest
        {
            get
            {
                if (this.IntoUnitObject == null)
                {
                    return "";
                }
                return Localize.GetString("Oldest_Item", "") + ": ";
            }
        }
        public string Value_DateTimeOldest
        {
            get
            {
                if (this.IntoUnitObject == null)
                {
                    return "";
                }

                if (this.IntoUnitObject.HZ_DateTimeOldest.HasValue)
                {
                    return this.IntoUnitObject.HZ_DateTimeOldest.Value.ToString("dd MMM yyyy");
                }
                else
                {
                    return Localize.GetString("NA", "");
                }
            }
        }
        public string Caption_DateTimeCleaned
        {
            get
            {
                if (this.IntoUnitObject == null)
                {
                    return "";
                }
                return Localize.GetString("Last_Cleaned", "") + ": ";
            }
        }
        public string Value_DateTimeCleaned
        {
            get
            {
                if (this.IntoUnitObject == null)
                {
                    return "";
                }

                if (this.IntoUnitObject.HZ_DateTimeCleaned.HasValue)
                {
                    return this.IntoUnitObject.HZ_DateTimeCleaned.Value.ToString("dd MMM yyyy");
                }
                else
                {
                    return Localize.GetString("NA", "");
                }
            }
        }
        public string Caption_DateTimeActive
        {
            get
            {
                if (this.IntoUnitObject == null)
                {
                    return "";
                }
                return Localize.GetString("Date_Active", "") + ": ";
            }
        }
        public string Value_DateTimeActive
        {
            get
            {
                if (this.IntoUnitObject == null)
                {
                    return "";
                }

                if (this.IntoUnitObject.HZ_DateTimeActive.HasValue)
                {
                    return this.IntoUnitObject.HZ_DateTimeActive.Value.ToString("dd MMM yyyy");
                }
                else
                {
                    return Localize.GetString("NA", "");
                }
            }
        }
        public string Caption_DateTimeLastSeen
        {
            get
            {
                if (this.IntoUnitObject == null)
                {
                    return "";
                }
                return Localize.GetString("Date_Last_Seen", "") + ": ";
            }
        }
        public string Value_DateTimeLastSeen
        {
            get
            {
                if (this.IntoUnitObject == null)
                {
                    return "";
                }

                if (this.IntoUnitObject.HZ_DateTimeLastSeen.HasValue)
                {
                    return this.IntoUnitObject.HZ_DateTimeLastSeen.Value.ToString("dd MMM yyyy");
                }
                else
                {
                    return Localize.GetString("NA", "");
                }
            }
        }
        public string Caption_DateTimeCompliance
        {
            get
            {
                if (this.IntoUnitObject == null)
                {
                    return "";
                }
                return Localize.GetString("Compliance_Date", "") + ": ";
            }
        }
        public string Value_DateTimeCompliance
        {
            get
            {
                if (this.IntoUnitObject == null)
                {
                    return "";
                }

                if (this.IntoUnitObject.HZ_DateTimeCompliance.HasValue)
                {
                    return this.IntoUnitObject.HZ_DateTimeCompliance.Value.ToString("dd MMM yyyy");
                }
                else
                {
                    return Localize.GetString("NA", "");
                }
            }
        }
        /// <summary>
        /// The shown code never computes TotalQty. Value_TotalQty formats whatever has been
        /// assigned to it.
        /// </summary>
        public decimal TotalQty { get; set; }
        private string UOM { get; set; }

        /// <summary>
        /// The quantified-status field starts at ContainsNoTrackedItem.
        /// </summary>
        private HazMat.DataObjects.HelperObjects.Enums.eUnitWasteQuantifiedStatus _QuantifiedStatusOfWasteInUnit = eUnitWasteQuantifiedStatus.ContainsNoTrackedItem;

        /// <summary>
        /// When this holds a non-blank message, Value_TotalQty shows the message instead of the
        /// quantity.
        /// </summary>
        private string _ErrorMsgTotalQtyInUnit = "";

        public string Caption_TotalQty
        {
            get
            {
                if (this.IntoUnitObject == null)
                {
                    return "";
                }
                return Localize.GetString("Quantity_In_Unit", "") + ": ";
            }
        }
        public string Value_TotalQty
        {
            get
            {
                if (this.IntoUnitObject == null)
                {
                    return "";
                }
                // IsNullOrWhiteSpace means a message made only of spaces is treated as no message,
                // and the quantity is shown instead.
                if (!string.IsNullOrWhiteSpace(_ErrorMsgTotalQtyInUnit))
                { 
                    return _ErrorMsgTotalQtyInUnit;
                }
                // "N2" gives two decimals with group separators of the current culture. For
                // example, TotalQty 1234.5 with UOM "kg" gives "1,234.50 kg" under an English
                // culture. A null UOM leaves a trailing space.
                return this.TotalQty.ToString("N2") + " " + this.UOM;
   
            }
        }
        public string Caption_TotalUnits
        {
            get
            {
                if (this.IntoUnitObject == null)
                {
                    return "";
                }
                return Localize.GetString("Number_Of_Unit", "") + ": ";
            }
        }
        public string Value_TotalUnits
        {
            get
            {
                if (this.IntoUnitObject == null)
                {
                    return "";
                }
                else
                {
                    // This counts the units in the current filtered list, StorageUnits, not the
                    // units in AddedStorageUnits.
                    return this.StorageUnits.Count().ToString();
                }
            }
        }
        /// <summary>
        /// These two collections build up the pending changes. OverPack copies both into the
        /// OverpackObject as plain lists.
        /// </summary>
        public MvvmHelpers.ObservableRangeCollection<Storage_Xref_Waste> AddedStorageUnits { get; } = new MvvmHelpers.ObservableRangeCollection<Storage_Xref_Waste>();
        public MvvmHelpers.ObservableRangeCollection<Storage_Xref_Waste> RemoveStorageUnits { get; } = new MvvmHelpers.ObservableRangeCollection<Storage_Xref_Waste>();


        private bool noSourceFound;
        /// <summary>
        /// MvvmHelpers SetProperty assigns the field and raises PropertyChanged only when the new
        /// value differs from the stored one. The other flag and message properties here use the
        /// same call.
        /// </summary>
        public bool NoSourceFound
        {
            get
            {
                return noSourceFound;
            }
            set
            {
                SetProperty(ref noSourceFound, value, "NoSourceFound");
            }
        }
        private string noSourceFoundMessage;
        public string NoSourceFoundMessage
        {
            get
            {
                return noSourceFoundMessage;
            }
            set
            {
                SetProperty(ref noSourceFoundMessage, value, "NoSourceFoundMessage");
            }
        }
        /// <summary>
        /// Call this only after the target unit has been set. The overpack object travels with
        /// whatever target it holds.
        /// </summary>
        public async Task<List<Msg_Action>> OverPack()
        {
            HazMatDLL.Over_Pack oP = new HazMatDLL.Over_Pack();
            // ToList copies the current contents, so edits to the observable collections during or
            // after the await do not change the lists being sent.
            overPackUnits.packedUnitsAdded = this.AddedStorageUnits.ToList();
            overPackUnits.packedUnitsRemoved = this.RemoveStorageUnits.ToList();
            // The result of PackUnits is returned unchanged, so the caller decides how to show the
            // messages.
            var msg = await oP.PackUnits(overPackUnits, Globals.user);
            return msg;
        }

        public OverpackViewModel(INavigation navigation, List<HazMat.DataObjects.HZP_MobileMenusAppletDetails> appParams) : base(navigation)
        {
            // The object must exist before SetParams runs, because SetParams writes the
            // allowed-waste value into it. Reversing the two lines would throw a
            // NullReferenceException.
            this.overPackUnits = new OverpackObject();
            this.SetParams(appParams);

        }
        /// <summary>
        /// Parameter names are trimmed and then matched exactly and case-sensitively. ALLOWEDWASTE
        /// is the only name acted on, and all others are ignored. If the name appears twice, the
        /// later value wins. A value of " ABC " is stored as "ABC". appParams must not be null, or
        /// the foreach throws.
        /// </summary>
        private void SetParams(List<HazMat.DataObjects.HZP_MobileMenusAppletDetails> appParams)
        {
            foreach (var p in appParams)
            {
                switch (p.HZ_ParamName.Trim())
                {
                    case "ALLOWEDWASTE":
                        this.overPackUnits.gsAllowedWaste = p.HZ_ParamValue.Trim();
                        break;
                   
                    default:
                        break;
                }
            }
        }
        /// <summary>
        /// These collections hold the storage units grouped under string keys, and a second
        /// collection of the same type.
        /// </summary>
        public ObservableRangeCollection<GroupedStorageUnitCollection<string, Storage_Xref_Waste>> StorageUnitsGrouped { get; set; } = new ObservableRangeCollection<GroupedStorageUnitCollection<string, Storage_Xref_Waste>>();
        public ObservableRangeCollection<GroupedStorageUnitCollection<string, Storage_Xref_Waste>> StorageUnitsGroupedCopy { get; set; } = new ObservableRangeCollection<GroupedStorageUnitCollection<string, Storage_Xref_Waste>>();

        /// <summary>
        /// The list is get-only and is updated in place with ReplaceRange, so a view bound to it
        /// keeps the same instance and receives a single reset notification.
        /// </summary>
        public ObservableRangeCollection<Storage_Xref_Waste> StorageUnits { get; } = new ObservableRangeCollection<Storage_Xref_Waste>();

        /// <summary>
        /// When Filter is null or empty, running the filter empties StorageUnits instead of looking
        /// anything up.
        /// </summary>
        public string Filter { get; set; }
        public int FilterBy { get; set; }

        private bool noSessionsFound;
        public bool NoSessionsFound
        {
            get
            {
                return noSessionsFound;
            }
            set
            {
                SetProperty(ref noSessionsFound, value, "NoSessionsFound");
            }
        }
        private string noSessionsFoundMessage;
        public string NoSessionsFoundMessage
        {
            get
            {
                return noSessionsFoundMessage;
            }
            set
            {
                SetProperty(ref noSessionsFoundMessage, value, "NoSessionsFoundMessage");
            }
        }
        ICommand forceRefreshCommand;

        /// <summary>
        /// Will refresh from the Server
        /// </summary>
        public ICommand ForceRefreshCommand =>
            forceRefreshCommand ?? (forceRefreshCommand = new Command(async () => await ExecuteForceRefreshCommandAsync()));

        /// <summary>
        /// A refresh passes true to the loader, which the command's summary describes as reloading
        /// from the server.
        /// </summary>
        async Task ExecuteForceRefreshCommandAsync()
        {
            await this.ExecuteLoadStorageUntisAsync(true);
            //Forces the data to be refreshed from the server.
        }


        ICommand filterStorageUnitsCommand;

        /// <summary>
        /// The command takes a bool argument, but ExecuteFilterStorageUnitsAsync sets force to
        /// false on entry, so the argument never reaches the lookup.
        /// </summary>
        public ICommand FilterStorageUntisCommand =>
    filterStorageUnitsCommand ??
    (filterStorageUnitsCommand = new Command<bool>(async (bool force) => await ExecuteFilterStorageUnitsAsync(force)));
        public async Task ExecuteFilterStorageUnitsAsync(bool force = false)
        {
            force = false;
            // The busy flag is raised before the lookup and lowered after sorting. NoSessionsFound
            // is cleared at the start of every filter run.
            IsBusy = true;
            NoSessionsFound = false;

            if (!string.IsNullOrEmpty(this.Filter))
            {
                // The lookup result replaces the whole list, so units from an earlier filter do
                // not carry over.
                var add = await this.getStorageUnitsByUnit(force);
                StorageUnits.ReplaceRange(add);
            }

            else
            {
                // Passing an empty collection to ReplaceRange clears the bound list while keeping
                // the same instance.
                StorageUnits.ReplaceRange(new ObservableRangeCollection<Storage_Xref_Waste>());

            }

            // Sorting runs in both branches, after StorageUnits has been replaced, so it always
            // works on the current filter result.
            this.SortUnits();
            IsBusy = false;
        }



        /// <summary>
        /// These are backing fields for further commands, and each one stays null until it is
        /// assigned.
        /// </summary>
        ICommand loadStorageUntisCommand;

        ICommand removeStorageUnitCommand;

        ICommand addStorageUnitCommand;
    }
}
