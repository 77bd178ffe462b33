/*
 * Backs a screen for recording exit-sign items. It keeps every entered value in one
 * ExitSignObject, exposes its parts as bindable properties, and fills pick lists from local
 * stores. The constructor copies applet parameters into that object first, so settings such as the
 * extension type are in place before ExecuteLoadAllCommandAsync queries by them. Lookup methods
 * turn typed strings (waste code, storage unit, tracking ID, serial) into records stored on the
 * same object and raise change notices for the properties that read through it. CreateRecord
 * passes the filled object to Pack_ExitSign, and SyncCreated can then push the local stores.
 */
using System;
using System.Linq;
using System.Windows.Input;
using System.Threading.Tasks;
using System.Collections.Generic;
using Xamarin.Forms;
using MvvmHelpers;
using HazMat.DataObjects;
using HazMat.DataObjects.HelperObjects;
using HazMat.Utils.Helpers;
using HazMatDLL;


namespace HazMat.Clients.Portable
{
    public class ExitSignViewModel : ViewModelBase
    {
        /// <summary>
        /// Pick lists for the form. ExtensionTypes, Manufacturers, Models and Licenses are built
        /// from extension records of the configured type in ExecuteLoadAllCommandAsync, and each
        /// ReplaceRange swaps in the whole contents.
        /// </summary>
        public ObservableRangeCollection<string> ExtensionTypes { get; } = new ObservableRangeCollection<string>();
        public ObservableRangeCollection<string> Manufacturers { get; } = new ObservableRangeCollection<string>();
        public ObservableRangeCollection<string> Licenses { get; } = new ObservableRangeCollection<string>();
        public ObservableRangeCollection<string> Models { get; } = new ObservableRangeCollection<string>();
        public ObservableRangeCollection<HZP_Waste_Master> WasteCodes { get; } = new ObservableRangeCollection<HZP_Waste_Master>();
        public ObservableRangeCollection<HZT_Nuclide_List> Nuclides { get; } = new ObservableRangeCollection<HZT_Nuclide_List>();

        /// <summary>
        /// Single state object behind the properties below, handed whole to the packing step in
        /// CreateRecord. The properties read and write its fields directly rather than keeping
        /// their own copies.
        /// </summary>
        public ExitSignObject exitSign = new ExitSignObject();

        /// <summary>
        /// Backing field for PackBySerial, set from the DEFAULTSEARCHMETHOD parameter.
        /// </summary>
        public bool _PackBySerial;

        private bool noSourceFound = false;
        private string noSourceFoundMessage;

        public ExitSignViewModel(INavigation navigation, List<HZP_MobileMenusAppletDetails> appParams)
            :base(navigation)
        {
            SetParams(appParams);
        }

       
        /// <summary>
        /// Exposes the nuclide rows stored on the exit sign. The setter compares by reference, so a
        /// notice is raised only when a different collection instance is assigned.
        /// </summary>
        public ObservableRangeCollection<ItemNuclide> ItemNuclides
        {
            get { return exitSign.itemNuclides; }
            set
            {
                if (exitSign.itemNuclides != value)
                {
                    exitSign.itemNuclides = value;
                    OnPropertyChanged(nameof(ItemNuclides));
                }
            }
        }

        /// <summary>
        /// The setter stores the flag without raising a change notice.
        /// </summary>
        public bool PackBySerial
        {
            get { return _PackBySerial; }
            set
            {
                _PackBySerial = value;

            }

        }

        /// <summary>
        /// InToStorageUnit holds the unit as text, and InToStorageUnitObject holds the resolved
        /// record set by setStorageUnitObjectByString. They are stored separately, and neither
        /// setter updates the other.
        /// </summary>
        public string InToStorageUnit
        {
            get { return exitSign.storageUnit; }
            set
            {
                if (exitSign.storageUnit != value)
                {
                    exitSign.storageUnit = value;
                    OnPropertyChanged(nameof(InToStorageUnit));
                }
            }
        }

        public HZP_Storage_Units InToStorageUnitObject
        {
            get { return exitSign.storageUnitObject; }
            set
            {
                if (exitSign.storageUnitObject != value)
                {
                    exitSign.storageUnitObject = value;
                    OnPropertyChanged(nameof(InToStorageUnitObject));
                }
            }
        }
        public HZP_Waste_Master Wastecode
        {
            get { return exitSign.wasteCode; }
            set
            {
                if (exitSign.wasteCode != value)
                {
                    exitSign.wasteCode = value;
                    OnPropertyChanged(nameof(Wastecode));
                }
            }
        }

        /// <summary>
        /// Typed tracking ID. Assigning a new value clears the pre-printed ID, so these two setters
        /// keep only one of them set. TrackingIDText is notified too because it chooses between the
        /// two.
        /// </summary>
        public string TrackingID
        {
            get { return exitSign.trackingId; }
            set
            {
                if (exitSign.trackingId != value)
                {
                    exitSign.trackingId = value;
                    exitSign.prePrintTrackingID = null;
                    OnPropertyChanged(nameof(TrackingID));
                    OnPropertyChanged(nameof(TrackingIDText));
                }
            }
        }

        /// <summary>
        /// Reads and writes the serial on the current extension record. With no extension, the
        /// getter returns null and the setter drops the value without notifying.
        /// </summary>
        public string SerialNo
        {
            get { return exitSign?.trackingID_Extension?.HZ_SerialNo; }
            set
            {
                if (exitSign?.trackingID_Extension != null)
                {
                    exitSign.trackingID_Extension.HZ_SerialNo = value;
                    OnPropertyChanged(nameof(SerialNo));
                }
            }
        }


        /// <summary>
        /// Returns the store's task directly, so the caller awaits the nuclide lookup by name.
        /// </summary>
        public Task<HZT_Nuclide_List> getNuclideByString(string nuclide)
        {
            return StoreManager.Nuclide_ListStore.GetItemsByNameAsync(nuclide);
        }

        /// <summary>
        /// Initial activity is stored as the tracking record's HZ_OriginalQty, and a missing record
        /// or a null quantity reads as 0. The setter does nothing until setTrackingIDObjectAsync or
        /// the serial lookup has placed a tracking record.
        /// </summary>
        public decimal InitialActivity
        {
            get
            {
                if (exitSign?.trackingIdObject == null || !exitSign.trackingIdObject.HZ_OriginalQty.HasValue)
                    return 0;
                return exitSign.trackingIdObject.HZ_OriginalQty.Value;
            }
            set {
                // Writes when the quantity is null or different. Setting 0 on a null quantity
                // therefore stores 0 and notifies, even though the getter already showed 0.
                if ((exitSign?.trackingIdObject != null) && (!exitSign.trackingIdObject.HZ_OriginalQty.HasValue || exitSign.trackingIdObject.HZ_OriginalQty.Value != value))
                {
                    exitSign.trackingIdObject.HZ_OriginalQty = value;
                    OnPropertyChanged(nameof(InitialActivity));
                }
            }
        }

        public string prePrintedTrackingID
        {
            get { return exitSign.prePrintTrackingID; }
            set
            {
                if (exitSign.prePrintTrackingID != value)
                {
                    exitSign.prePrintTrackingID = value;
                    //set the typed in tracking ID to nothing so that they are mutually exclusive.
                    exitSign.trackingId = null;
                    OnPropertyChanged(nameof(prePrintedTrackingID));
                    OnPropertyChanged(nameof(TrackingIDText));
                }
            }
        }

        /// <summary>
        /// Prefers the typed ID, then the pre-printed one, and returns an empty string rather than
        /// null when neither is set.
        /// </summary>
        public string TrackingIDText
        {
            get
            {
                if (exitSign.trackingId != null)
                    return exitSign.trackingId;
                else if (exitSign.prePrintTrackingID != null)
                    return exitSign.prePrintTrackingID;
                else
                    return "";
            }
        }

        /// <summary>
        /// Unlike ManufacturerDate, this getter supplies a default. With no extension it returns
        /// the current time without storing it. With an extension whose date is null, it writes the
        /// current time into that extension, so just reading the property changes the record.
        /// </summary>
        public DateTime? ManufactureDate
        {
            get
            {
                if (exitSign?.trackingID_Extension == null)
                {
                    return DateTime.Now;
                }
                else if (exitSign?.trackingID_Extension?.HZ_DateManufactured == null)
                {
                    exitSign.trackingID_Extension.HZ_DateManufactured = DateTime.Now;
                    return exitSign?.trackingID_Extension?.HZ_DateManufactured;
                }
                return exitSign?.trackingID_Extension?.HZ_DateManufactured;
            }
            set
            {
                // Writes are ignored while no extension record is loaded.
                if ((exitSign?.trackingID_Extension != null) && (exitSign?.trackingID_Extension?.HZ_DateManufactured != value))
                {
                    if (exitSign?.trackingID_Extension != null)
                    {
                        exitSign.trackingID_Extension.HZ_DateManufactured = value;
                        OnPropertyChanged(nameof(ManufactureDate));
                    }
                }
            }
        }

        /// <summary>
        /// Replacing the extension record changes what every extension-backed property returns, so
        /// notices are raised for those dependents too. SerialNo and ManufacturerDate are not in
        /// this list; the lookup methods notify them.
        /// </summary>
        public HZP_TrackingID_Extension TrackingID_ExtensionObject
        {
            get { return exitSign.trackingID_Extension; }
            set
            {
                if (exitSign.trackingID_Extension != value)
                {
                    exitSign.trackingID_Extension = value;

                    OnPropertyChanged(nameof(TrackingID_ExtensionObject));
                    OnPropertyChanged(nameof(ManufactureDate));
                    OnPropertyChanged(nameof(ItemType));
                    OnPropertyChanged(nameof(Model));
                    OnPropertyChanged(nameof(Licence));
                    OnPropertyChanged(nameof(Manufacturer));



                }
            }
        }


        /// <summary>
        /// ItemType, Model, Licence, Manufacturer and ManufacturerDate share one pattern. Each
        /// reads through to the extension record, returns null when there is none, and ignores
        /// writes until an extension record exists.
        /// </summary>
        public string ItemType
        {
            get { return exitSign?.trackingID_Extension?.HZ_Type; }
            set {
                if ((exitSign?.trackingID_Extension != null) && (exitSign?.trackingID_Extension?.HZ_Type != value))
                {
                    if (exitSign?.trackingID_Extension != null)
                    {
                        exitSign.trackingID_Extension.HZ_Type = value;
                        OnPropertyChanged(nameof(ItemType));
                    }
                }
            }
        }

        public string Model
        {
            get { return exitSign?.trackingID_Extension?.HZ_ModelNo; }
            set {
                if ((exitSign?.trackingID_Extension != null) && (exitSign?.trackingID_Extension?.HZ_ModelNo != value))
                {
                    exitSign.trackingID_Extension.HZ_ModelNo = value;
                    OnPropertyChanged(nameof(Model));
                }
            }
        }

        public string Licence
        {
            get
            {
                return exitSign?.trackingID_Extension?.HZ_LicenceNo;
            }
            set
            {
                if ((exitSign?.trackingID_Extension != null) && (exitSign?.trackingID_Extension?.HZ_LicenceNo != value))
                {
                    exitSign.trackingID_Extension.HZ_LicenceNo = value;
                    OnPropertyChanged(nameof(Licence));
                }
            }
        }

        public string Manufacturer
        {
            get
            {
                return exitSign?.trackingID_Extension?.HZ_Manufacturer;
            }
            set
            {
                if ((exitSign?.trackingID_Extension != null) && (exitSign?.trackingID_Extension?.HZ_Manufacturer != value))
                {
                    exitSign.trackingID_Extension.HZ_Manufacturer = value;
                    OnPropertyChanged(nameof(Manufacturer));
                }
            }
        }

        /// <summary>
        /// Same stored date as ManufactureDate but with no default, so it returns null when the
        /// extension has no date.
        /// </summary>
        public DateTime? ManufacturerDate
        {
            get { return exitSign?.trackingID_Extension?.HZ_DateManufactured; }
            set
            {
                if ((exitSign?.trackingID_Extension != null) && (exitSign?.trackingID_Extension?.HZ_DateManufactured != value))
                {
                    exitSign.trackingID_Extension.HZ_DateManufactured = value;
                    OnPropertyChanged(nameof(ManufacturerDate));
                }
            }
        }

        /// <summary>
        /// Copies applet parameters into the exit sign by name. Names and values are trimmed, names
        /// are matched case-sensitively, and unknown names are skipped. The list is applied in
        /// order, so a repeated name overwrites the earlier value.
        /// </summary>
        void SetParams(List<HZP_MobileMenusAppletDetails> appParams)
        {
            foreach (HZP_MobileMenusAppletDetails param in appParams)
            {
                switch (param.HZ_ParamName.Trim())
                {
                    case "FROMUNIT":
                        exitSign.gsFromUnit = param.HZ_ParamValue.Trim();
                        break;

                    case "UOM":
                        exitSign.gsUOM = param.HZ_ParamValue.Trim();
                        break;

                    case "WASTECODE":
                        exitSign.gsWASTECODE = param.HZ_ParamValue.Trim();
                        break;

                    case "EXTENSIONTYPE":
                        exitSign.gsEXTENSIONTYPE = param.HZ_ParamValue.Trim();
                        break;

                    case "TOUNITMAXACTIVITY":
                        exitSign.gsTOUNITMAXACTIVITY = param.HZ_ParamValue.Trim();
                        break;

                    case "PACKEDUNITTYPE":
                        exitSign.gsPACKEDUNITTYPE = param.HZ_ParamValue.Trim();
                        break;

                    case "EXTENSIONTYPETEXT":
                        exitSign.gsEXTENSIONTYPETEXT = param.HZ_ParamValue.Trim();
                        break;

                    case "DEFAULTSEARCHMETHOD":

                        exitSign.gsDEFAULTSEARCHMETHOD = param.HZ_ParamValue.Trim();
                        // Only "S", in any case and with surrounding spaces, selects search by
                        // serial. For example, " s " gives true and "T" gives false.
                        if (exitSign.gsDEFAULTSEARCHMETHOD.ToUpper().Trim() == "S")
                            PackBySerial = true;
                        else
                            PackBySerial = false;
                        break;

                    case "USETRACKINGPREPRINTS":
                        // Unlike the search method, this match is case-sensitive. "YES" turns
                        // pre-printed tracking IDs on, while "yes" or "Y" turn them off.
                        if (param.HZ_ParamValue.Trim() == "YES")
                            exitSign.gbUSETRACKINGPREPRINTS = true;
                        else
                            exitSign.gbUSETRACKINGPREPRINTS = false;
                        break;

                    case "USEBASICMODE":

                        // Uses the same exact "YES" test as the pre-print setting.
                        if (param.HZ_ParamValue.Trim() == "YES")
                            exitSign.gbUSEBASICMODE = true;
                        else
                            exitSign.gbUSEBASICMODE = false;
                        break;

                    case "DEFAULTNUCLIDE":
                        exitSign.gsDEFAULTNUCLIDE = param.HZ_ParamValue.Trim();
                        
                        break;
                }
            }
        }

        /// <summary>
        /// Runs only when auto-sync after a transaction is "Y". On a cellular connection it also
        /// needs AllowSyncOnCellular_YN to be "Y", while any other connection type syncs. Because
        /// it is async void, callers cannot await it or observe its exceptions.
        /// </summary>
        public async void SyncCreated()
        {
            IConnection _connection = DependencyService.Get<IConnection>();

            if (Globals.AutoSyncAfterTrans_YN == "Y")
            {
                if ((Globals.AllowSyncOnCellular_YN == "Y" && _connection.ActiveConnectionType() == ConnectionTypes.Cellular) || (_connection.ActiveConnectionType() != ConnectionTypes.Cellular))
                {
                    // The four stores sync one after another in this order, each awaited before
                    // the next starts.
                    await StoreManager.StorageUnitStore.SyncAsync();
                    await StoreManager.TrackingidStore.SyncAsync();
                    await StoreManager.TrackingID_ExtensionStore.SyncAsync();
                    await StoreManager.SystemHistoryStore.SyncAsync();

                }
            }
        }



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
        /// Created on first access and reused after that. The bool command parameter is passed
        /// through as force.
        /// </summary>
        ICommand loadAllCommand;
        public ICommand LoadAllCommand =>
            loadAllCommand ?? (loadAllCommand = new Command<bool>(async (force) => await ExecuteLoadAllCommandAsync(force)));

        /// <summary>
        /// Returns false at once while another load is running. Otherwise it reloads every pick
        /// list and returns true, including when an exception is caught, so true shows that a load
        /// was attempted, not that every list was filled.
        /// </summary>
        public async Task<bool> ExecuteLoadAllCommandAsync(bool force = false)
        {
            if (IsBusy) { return await Task.FromResult(false); }

            try
            {
                force = false;
                // IsBusy is set before the first await, so a second call arriving during the load
                // hits the guard above.
                IsBusy = true;

                IEnumerable<HZP_TrackingID_Extension> trackingIDsExtensions = await StoreManager.TrackingID_ExtensionStore.GetItemsByType(exitSign.gsEXTENSIONTYPE);
                // Distinct descriptions keep the order they were first seen. With no records the
                // list is just "Exit Sign" and "Other"; otherwise those two are appended if
                // missing, so both are always offered.
                ExtensionTypes.ReplaceRange(trackingIDsExtensions.Select(t => t.HZ_Description).Where(t => t != null).Distinct());
                if (ExtensionTypes.Count == 0)
                {
                    ExtensionTypes.Add("Exit Sign");
                    ExtensionTypes.Add("Other");
                }
                else
                {
                    if (!ExtensionTypes.Contains("Exit Sign"))
                        ExtensionTypes.Add("Exit Sign");

                    if (!ExtensionTypes.Contains("Other"))
                        ExtensionTypes.Add("Other");
                }
                // Waste codes are limited to class "7" from the waste master store.
                WasteCodes.ReplaceRange(await StoreManager.WasteMasterStore.GetItemsByClassAsync("7"));
                Nuclides.ReplaceRange(await StoreManager.Nuclide_ListStore.GetItemsAsync(false));
                // These three lists are sorted and deduplicated, unlike ExtensionTypes, which
                // keeps store order.
                Manufacturers.ReplaceRange(trackingIDsExtensions.Select(t => t.HZ_Manufacturer).Where(t => t != null).OrderBy(t=>t).Distinct());
                Models.ReplaceRange(trackingIDsExtensions.Select(t => t.HZ_ModelNo).Where(t => t != null).OrderBy(t => t).Distinct());
                Licenses.ReplaceRange(trackingIDsExtensions.Select(t => t.HZ_LicenceNo).Where(t => t != null).OrderBy(t => t).Distinct());

                IsBusy = false;
            }
            catch (Exception)
            {
                // On any exception, lists already replaced before the failure keep their new
                // contents, and only the busy flag is reset.
                IsBusy = false;
            }
            return await Task.FromResult(true);
        }






        /// <summary>
        /// Loads the lists first when WasteCodes is still empty. It then picks the first code whose
        /// HZ_Waste matches ignoring case and surrounding spaces, so " abc" matches "ABC". With no
        /// match, Wastecode becomes null and false is returned.
        /// </summary>
        public async Task<bool> setWasteCodeByString(string wasteCode)
        {
            if (WasteCodes.Count == 0)
            {
                await ExecuteLoadAllCommandAsync();
                OnPropertyChanged(nameof(WasteCodes));
            }
            Wastecode = WasteCodes.Where(wc => wc.HZ_Waste.ToUpper().Trim() == wasteCode.ToUpper().Trim()).FirstOrDefault();
            if (Wastecode == null)
                return false;
            return true;
        }

        public async Task<bool> setStorageUnitObjectByString(string unit)
        {
            // The store result is cast to a List. On a match the first unit becomes
            // InToStorageUnitObject; with none found, the current unit object is left as it was
            // and false is returned.
            List<HZP_Storage_Units> storageUnitsFound = (List<HZP_Storage_Units>)await StoreManager.StorageUnitStore.GetStorageUnitsByUnit(false, unit, false);

            if (storageUnitsFound.Count() > 0)
            {
                InToStorageUnitObject = storageUnitsFound.FirstOrDefault();
                return true;
            }

            return false;
        }

        /// <summary>
        /// True when the store returns at least one tracking record for the ID; a null result
        /// counts as not existing.
        /// </summary>
        public async Task<bool> trackingIDAlreadyExists(string trackingID)
        {
            IEnumerable<HZP_TrackingID> trackingIDs = await StoreManager.TrackingidStore.GetTrackingID(trackingID);

            if (trackingIDs != null && trackingIDs.Count() > 0)
            {
                return true;
            }
            else
            {
                return false;
            }
        }

        /// <summary>
        /// Finds where the tracking ID currently sits. It takes the first tracking record's
        /// HZ_Unit, loads that unit, and returns it only if its unit type equals packingUnitType
        /// ignoring case and surrounding spaces. An unknown ID, a missing unit or a different unit
        /// type gives null.
        /// </summary>
        public async Task<HZP_Storage_Units> checkIfItemAlreadyPackedIntoUnitOfThisUnitType(string trackingID, string packingUnitType)
        {
            IEnumerable<HZP_TrackingID> trackingIDs = await StoreManager.TrackingidStore.GetTrackingID(trackingID);

            if (trackingIDs != null && trackingIDs.Count() > 0)
            {

                IEnumerable<HZP_Storage_Units> unit = (IEnumerable<HZP_Storage_Units>)await StoreManager.StorageUnitStore.GetStorageUnitsByUnit(false, trackingIDs.FirstOrDefault()?.HZ_Unit, false);

                if (unit != null && unit.Count() > 0)
                {
                    if (unit.FirstOrDefault()?.HZ_UnitType?.ToUpper().Trim() == packingUnitType.ToUpper().Trim())
                        return unit.FirstOrDefault();
                }
            }
            return null;
        }

        /// <summary>
        /// Loads the tracking record and its extension for the ID. With no tracking record, both
        /// are cleared and false is returned. Otherwise the existing extension is used, or a new
        /// one is created for this ID.
        /// </summary>
        public async Task<bool> setTrackingIDObjectAsync(string trackingID)
        {
            IEnumerable<HZP_TrackingID> TrackingIDObject = await StoreManager.TrackingidStore.GetTrackingID(trackingID);
            IEnumerable<HZP_TrackingID_Extension> trackingIDExtensionObject = await StoreManager.TrackingID_ExtensionStore.GetTrackingID(trackingID);

            if (TrackingIDObject.Count() <= 0)
            {
                exitSign.trackingIdObject = null;
                TrackingID_ExtensionObject = null;
                    return false;
            }
            else
            {
                if (trackingIDExtensionObject.Count() <= 0)
                {
                    // The initializer reads SerialNo before the assignment replaces the extension,
                    // so the serial of the previously loaded extension carries over to the new
                    // one.
                    TrackingID_ExtensionObject = new HZP_TrackingID_Extension
                    {
                        HZ_Trackingid = TrackingIDObject.FirstOrDefault()?.HZ_Trackingid,
                        HZ_SerialNo = SerialNo
                    };
                    // Runs after the new extension is in place, so the setter's null check passes
                    // and the current time is stored as the date.
                    ManufactureDate = DateTime.Now;
                }
                else
                {
                    TrackingID_ExtensionObject = trackingIDExtensionObject.FirstOrDefault();
                }
                // The tracking record is set after the extension. The SerialNo notice below covers
                // the serial, which the extension setter does not announce.
                exitSign.trackingIdObject = TrackingIDObject.FirstOrDefault();
            }
            OnPropertyChanged(nameof(SerialNo));

            return true;
        }

        /// <summary>
        /// Finds the extension by serial, or starts a new one holding just that serial. In both
        /// cases the tracking record becomes a fresh empty HZP_TrackingID, and true is always
        /// returned.
        /// </summary>
        public async Task<bool> setrackingID_ExtensionBySerialAsync(string serial)
        {
            HZP_TrackingID_Extension trackingIDExtensionBySerialObject = await StoreManager.TrackingID_ExtensionStore.GetTrackingIDBySerial(serial);

            if (trackingIDExtensionBySerialObject == null)
            {
                trackingIDExtensionBySerialObject = new HZP_TrackingID_Extension
                {
                    HZ_SerialNo = serial,
                };

                TrackingID_ExtensionObject = trackingIDExtensionBySerialObject;
                exitSign.trackingIdObject = new HZP_TrackingID();
            }
            else
            {
                TrackingID_ExtensionObject = trackingIDExtensionBySerialObject;
                exitSign.trackingIdObject = new HZP_TrackingID();
            }
            setTrackingIDExtensionObjectFieldsAsync();
           
            return true;
        }

        /// <summary>
        /// Runs synchronously and only raises notices for the extension-backed fields, including
        /// SerialNo and ManufacturerDate, which the extension setter does not cover.
        /// </summary>
        void setTrackingIDExtensionObjectFieldsAsync()
        {
            OnPropertyChanged(nameof(SerialNo));
            OnPropertyChanged(nameof(ItemType));
            OnPropertyChanged(nameof(Manufacturer));
            OnPropertyChanged(nameof(Licence));
            OnPropertyChanged(nameof(Model));
            OnPropertyChanged(nameof(ManufacturerDate));
        }

        /// <summary>
        /// Hands the whole exit sign and the current user to Pack_ExitSign.PackItems and returns
        /// its message list as is. This method adds nothing to the object, so whatever the lookups
        /// and bound properties set is what gets packed.
        /// </summary>
        public async Task<List<Msg_Action>> CreateRecord()
        {

            Pack_ExitSign g = new Pack_ExitSign();
            List<Msg_Action> retVal = await g.PackItems(exitSign, Globals.user);
             return retVal;
        }
    }
}
