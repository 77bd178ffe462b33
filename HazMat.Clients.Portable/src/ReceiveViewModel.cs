/*
 * Backs a screen for receiving a storage unit. Every bound property reads and writes one shared
 * ReceiveObject, and that object is passed whole to the HazMatDLL receive and label-print calls.
 * The constructor seeds the object from menu applet parameters. The set...ByString methods resolve
 * typed or scanned codes against lookup collections, and ExecuteLoadAllCommandAsync fills the
 * picker lists. Both fetch a list from StoreManager only when it is empty. SyncCreated then pushes
 * three stores, depending on global settings and the connection type.
 */
using System;
using Xamarin.Forms;
using System.Collections.Generic;
using HazMat.DataObjects;
using HazMat.DataObjects.HelperObjects;
using System.Threading.Tasks;
using System.Linq;
using System.Windows.Input;
using HazMat.Utils.Helpers;
using HazMatDLL;

namespace HazMat.Clients.Portable
{
    public class ReceiveViewModel : ViewModelBase
    {
        private string msg;
        private cRetval retval;

        /// <summary>
        /// The only state the receive and print calls use. The properties below write straight into
        /// it, and PerformReceiveOperation sends it as it stands, so whatever is set here is
        /// exactly what gets received.
        /// </summary>
        public ReceiveObject receiveUnit;
        /// <summary>
        /// These lookup lists are filled from StoreManager only while they are empty, and this
        /// class never reloads them afterwards. Zones is filled only by setZoneByString, and
        /// Reasons only by ExecuteLoadAllCommandAsync.
        /// </summary>
        public MvvmHelpers.ObservableRangeCollection<HZP_Zone> Zones { get; } = new MvvmHelpers.ObservableRangeCollection<HZP_Zone>();
        public MvvmHelpers.ObservableRangeCollection<HZP_Business_Cards> Contractors { get; } = new MvvmHelpers.ObservableRangeCollection<HZP_Business_Cards>();
        public MvvmHelpers.ObservableRangeCollection<HZP_Storage_Unit_Types> UnitTypes { get; } = new MvvmHelpers.ObservableRangeCollection<HZP_Storage_Unit_Types>();
        public MvvmHelpers.ObservableRangeCollection<HZP_Printers> Printers { get; } = new MvvmHelpers.ObservableRangeCollection<HZP_Printers>();
        public MvvmHelpers.ObservableRangeCollection<HZP_Received_Unit_Reasons> Reasons { get; } = new MvvmHelpers.ObservableRangeCollection<HZP_Received_Unit_Reasons>();

        /// <summary>
        /// receiveUnit must exist before SetParams runs because SetParams writes into it. appParams
        /// must not be null, since SetParams enumerates it.
        /// </summary>
        public ReceiveViewModel(INavigation navigation, List<HZP_MobileMenusAppletDetails> appParams) : base(navigation)
        {
            receiveUnit = new ReceiveObject();
            SetParams(appParams);
        }

        /// <summary>
        /// Creates a new Receive_Units on each call and passes the whole receiveUnit together with
        /// the current Globals.user.
        /// </summary>
        public async Task<List<Msg_Action>> PerformReceiveOperation()
        {
            List<Msg_Action> MyMsg_Action = new List<Msg_Action>();
            try
            {
                HazMatDLL.Receive_Units dll = new HazMatDLL.Receive_Units();

                // The DLL's message/action list is returned as it is. On an exception the list
                // holds a single error message with the exception text.
                return await dll.Receive_Back(receiveUnit, Globals.user, true);

            }
            catch (Exception ex)
            {
                msg = "Exception witihn [ReceiveViewModel.PerformReceiveOperation()]. Ex = " + ex.Message;
                MyMsg_Action.Add(new Msg_Action { Style = (int)AlertStyle.Error, Type = (int)MessageType.Client, Message = msg });
                return MyMsg_Action;
            }
        }

        /// <summary>
        /// Reads the printer, label format and label count from receiveUnit, so these need to be
        /// set before the call. The site comes from Globals.user.
        /// </summary>
        public async Task<Msg_Action> PrintLabels(string UnitId, string TrackingID)
        {
            HazMatDLL.PrintLablesForWaste dll = new PrintLablesForWaste();

            // An unset printer or label format falls back to an empty string, so the DLL gets text
            // rather than null for both.
            string printer = "";
            string labeltoUse = "";
            if (receiveUnit.StorageUnitPrinter != null)
                printer = receiveUnit.StorageUnitPrinter.HZ_Printer;
            if (receiveUnit.gsLabelFormatName != null)
                labeltoUse = receiveUnit.gsLabelFormatName;

            // Sends the Print_Receive_Labels classification. The remaining literal arguments are
            // the same on every call.
            Msg_Action ma = await dll.PrintLabels(UnitId,
                                                    Globals.user.HZ_Site,
                                                    printer,
                                                    "",
                                                    labeltoUse,
                                                    receiveUnit.NumberOfUnitLabels,
                                                    null, 0, null,
                                                    cEnums.eTypeOfClassification.Print_Receive_Labels,
                                                    false,
                                                    "",
                                                    "");

            return ma;
        }

        /// <summary>
        /// Because this method is async void, callers cannot await it and get control back before
        /// the syncs complete. Nothing happens unless AutoSyncAfterTrans_YN is exactly "Y".
        /// </summary>
        public async void SyncCreated()
        {
            var connection = DependencyService.Get<IConnection>(DependencyFetchTarget.GlobalInstance);
            if (Globals.AutoSyncAfterTrans_YN == "Y")
            {
                // Sync always runs on a non-cellular connection. On cellular it runs only when
                // AllowSyncOnCellular_YN is "Y"; for example, cellular with "N" skips the sync.
                if ((Globals.AllowSyncOnCellular_YN == "Y" && connection.ActiveConnectionType() == ConnectionTypes.Cellular) || (connection.ActiveConnectionType() != ConnectionTypes.Cellular))
                {
                    // The syncs run one after another: storage units, then tracking IDs, then
                    // system history. Each is awaited before the next starts.
                    await StoreManager.StorageUnitStore.SyncAsync();
                    await StoreManager.TrackingidStore.SyncAsync();
                    await StoreManager.SystemHistoryStore.SyncAsync();
                }
            }
        }

        /// <summary>
        /// This is the inverse of the flag. It is true when the AUTOSTORAGEUNIT parameter was
        /// anything other than "YES".
        /// </summary>
        public bool AutoGenStorageUnit
        {
            get { return !receiveUnit.gbUnitAutoCreateFlag; }
        }

        public HZP_Printers StorageUnitPrinter
        {
            get { return receiveUnit.StorageUnitPrinter; }
            set
            {
                // Like the other notifying setters here, this raises OnPropertyChanged only when
                // != reports a difference, so assigning the same value again is silent.
                if (receiveUnit.StorageUnitPrinter != value)
                {
                    receiveUnit.StorageUnitPrinter = value;
                    OnPropertyChanged();
                }
            }
        }

        public Int32 NumberOfUnitLabels
        {
            get { return receiveUnit.NumberOfUnitLabels; }
            set
            {
                if (receiveUnit.NumberOfUnitLabels != value)
                {
                    receiveUnit.NumberOfUnitLabels = value;
                    OnPropertyChanged();
                }
            }
        }

        public string StorageUnit
        {
            get { return receiveUnit.storageUnit; }
            set
            {
                // The comparison uses the untrimmed input. Setting " A1" when "A1" is stored
                // therefore stores "A1" again and still raises a change. A null value is stored
                // without trimming.
                if (receiveUnit.storageUnit != value)
                {
                    if (value == null) { receiveUnit.storageUnit = value; }
                    else { receiveUnit.storageUnit = value.Trim(); }
                    OnPropertyChanged();
                }
            }
        }
        public HZP_Storage_Units StorageUnitObject
        {
            get { return receiveUnit.storageUnitObject; }
            set
            {
                // This setter never raises OnPropertyChanged, so bindings to this property do not
                // refresh when it is assigned.
                receiveUnit.storageUnitObject = value;
            }
        }
        
        public HZP_Business_Cards Contractor
        {
            get { return receiveUnit.contractor; }
            set
            {
                if (receiveUnit.contractor != value)
                {
                    receiveUnit.contractor = value;
                    OnPropertyChanged();
                }
            }
        }

        public HZP_Storage_Unit_Types StorageUnitType
        {
            get { return receiveUnit.storageUnitType; }
            set
            {
                if (receiveUnit.storageUnitType != value)
                {
                    receiveUnit.storageUnitType = value;
                    OnPropertyChanged();
                }
            }
        }

        public string Reference
        {
            get { return receiveUnit.Reference; }
            set
            {
                if (receiveUnit.Reference != value)
                {
                    receiveUnit.Reference = value;
                    OnPropertyChanged();
                }
            }
        }

        public string Quantity
        {
            // Quantity is exposed as text for binding. The setter compares the text form, so "05"
            // against 5 still parses and raises a change. Text that is not an integer, such as a
            // cleared field, gives 0.
            get { return receiveUnit.iQuantity.ToString(); }
            set
            {
                // After a successful parse the getter returns the normalised text, so "05" reads
                // back as "5".
                if (receiveUnit.iQuantity.ToString() != value)
                {
                    int quantity;
                    Int32.TryParse(value, out quantity);
                    receiveUnit.iQuantity = quantity;
                    OnPropertyChanged();
                }
            }
        }

        public HZP_Received_Unit_Reasons Reason
        {
            get { return receiveUnit.ReasonCode; }
            set
            {
                if (receiveUnit.ReasonCode != value)
                {
                    receiveUnit.ReasonCode = value;
                    OnPropertyChanged();
                }
            }
        }

        /// <summary>
        /// Parameter names are trimmed and then matched case-sensitively. SITE and unknown names
        /// are ignored. If a name appears twice, the later value overwrites the earlier one. Each
        /// value is trimmed before use.
        /// </summary>
        void SetParams(List<HZP_MobileMenusAppletDetails> appParams)
        {
            foreach (HZP_MobileMenusAppletDetails item in appParams)
            {
                string pName = item.HZ_ParamName.Trim();
                switch (pName)
                {
                    case "BUSINESSCARD":
                        receiveUnit.gsBUSINESSCARD = item.HZ_ParamValue.Trim();
                        break;
                    case "ZONE":
                        receiveUnit.PARAM_ZoneToReceiveTo = item.HZ_ParamValue.Trim();
                        break;
                    case "LABELFORMAT":
                        receiveUnit.gsLabelFormatName = item.HZ_ParamValue.Trim();
                        break;
                    case "NUMOFLABELS":
                        // Text that is not a number, or that falls outside short range, leaves 0.
                        // For example, "3" gives 3 and "abc" gives 0.
                        short NumberOfLabels = 0;
                        short.TryParse(item.HZ_ParamValue.Trim(), out NumberOfLabels);
                        receiveUnit.giNoOfLabelsRequired = NumberOfLabels;
                        break;
                    case "PRINTER":
                        receiveUnit.gsPrinterName = item.HZ_ParamValue.Trim();
                        break;
                    case "AUTOSTORAGEUNIT":
                        // The match is exact and case-sensitive, so "Yes" or "yes" clears the
                        // flag. PROMPTFORREFDATA below follows the same rule.
                        if (item.HZ_ParamValue.Trim() == "YES")
                            receiveUnit.gbUnitAutoCreateFlag = true;
                        else
                            receiveUnit.gbUnitAutoCreateFlag = false;
                        break;
                    case "STORAGEUNITTYPE":
                        receiveUnit.gsUnitType = item.HZ_ParamValue.Trim();
                        break;
                    case "PROMPTFORREFDATA":
                        if (item.HZ_ParamValue.Trim() == "YES")
                        {
                            receiveUnit.gbPROMPTFORREFDATA = true;
                        }
                        else
                        {
                            receiveUnit.gbPROMPTFORREFDATA = false;
                        }
                        break;
                    case "SITE":
                        break;
                    default:
                        break;
                }
            }
        }

        /// <summary>
        /// Zones are loaded on first use. A miss leaves zoneToReceiveTo null and returns false. The
        /// field is written directly, so no change notification is raised.
        /// </summary>
        public async Task<bool> setZoneByString(string zone)
        {
            if (Zones.Count <= 0)
            {
                Zones.ReplaceRange(await getZones(false));
            }

            // Stored zones are trimmed and uppercased, but the input is only uppercased. An input
            // with surrounding spaces, such as " Z1", therefore never matches.
            receiveUnit.zoneToReceiveTo = Zones.Where(u => u.HZ_Zone.ToUpper().Trim() == zone.ToUpper()).FirstOrDefault();
            if (receiveUnit.zoneToReceiveTo == null)
            {
                return false;
            }
            return true;
        }

        /// <summary>
        /// Contractors are loaded and sorted by description the first time this is called.
        /// </summary>
        public async Task<bool> setBusinessCardByString(string contractor)
        {
            if (Contractors.Count == 0)
            {
                var tList = await StoreManager.Business_CardsStore.GetItemsAsync();
                Contractors.ReplaceRange(tList.OrderBy(b => b.HZ_BusinessDescription));
            }
            // Both sides are trimmed and uppercased before comparing. Assigning through the
            // Contractor property raises a notification, and a miss sets Contractor to null,
            // clearing any earlier choice.
            Contractor = Contractors.Where(wc => wc.HZ_BusinessCard.ToUpper().Trim() == contractor.ToUpper().Trim()).FirstOrDefault();
            if (Contractor == null)
                return false;

            return true;
        }

        public async Task<bool> setStorageUnitTypeByString(string storageUnitType)
        {
            if (UnitTypes.Count == 0)
            {
                UnitTypes.ReplaceRange(await getUnitTypes(false));
            }
            // This works the same way as the contractor lookup: a case- and space-insensitive
            // match, and a miss clears StorageUnitType to null.
            StorageUnitType = UnitTypes.Where(wc => wc.HZ_UnitType.ToUpper().Trim() == storageUnitType.ToUpper().Trim()).FirstOrDefault();
            if (StorageUnitType == null)
                return false;

            return true;
        }

        public async Task<bool> setStorageUnitByString(string storageUnit)
        {
            // The storage unit is queried from the store on every call rather than from a cached
            // list.
            IEnumerable<HZP_Storage_Units> su = await StoreManager.StorageUnitStore.GetStorageUnitsByUnit(false, storageUnit, false);
            StorageUnitObject = su.FirstOrDefault();
            // On a miss, StorageUnitObject becomes null while the StorageUnit text keeps its
            // previous value.
            if (StorageUnitObject == null)
                return false;

            // This goes through the StorageUnit setter, so the stored text is the trimmed input.
            StorageUnit = storageUnit;
            return true;
        }

        public async Task<bool> setStorageUnitPrinterByString(string printer)
        {
            if (Printers.Count <= 0)
            {
                // Only printers in the current user's zone are loaded.
                Printers.ReplaceRange(await StoreManager.PrinterStore.GetItemsByZoneAsync(false, Globals.user.HZ_Zone));
            }
            // As with zones, only the input is left untrimmed, so trailing spaces in the printer
            // name prevent a match.
            StorageUnitPrinter = Printers.Where(u => u.HZ_Printer.ToUpper().Trim() == printer.ToUpper()).FirstOrDefault();
            if (StorageUnitPrinter == null)
                return false;

            return true;
        }

        public async Task<HZP_Zone_Types> getZoneTypeByString(string zoneType)
        {
            return await StoreManager.ZoneTypesStore.GetZoneTypeByName(zoneType);
        }

        #region Commands

        ICommand forceRefreshCommand;
        public ICommand ForceRefreshCommand
        {
            // The command is created on first access and reused afterwards. The other command
            // below works the same way.
            get { return forceRefreshCommand ?? (forceRefreshCommand = new Command(async () => await ExecuteForceRefreshCommandAsync())); }
        }
        async Task ExecuteForceRefreshCommandAsync()
        {
            await ExecuteLoadAllCommandAsync(true);
        }

        async Task<IEnumerable<HZP_Storage_Unit_Types>> getUnitTypes(bool force)
        {
            // The force argument is not passed on; the store is always asked with false. The zone
            // and printer helpers below do the same.
            return await StoreManager.StorageUnitTypeStore.GetItemsAsync(false);
        }
        async Task<IEnumerable<HZP_Zone>> getZones(bool force)
        {
            return await StoreManager.ZoneStore.GetItemsAsync(false);
        }
        async Task<IEnumerable<HZP_Printers>> getPrinters(bool force)
        {
            return await StoreManager.PrinterStore.GetItemsAsync(false);
        }

        /// <summary>
        /// Appends an entry with an empty reason code and the description "Ok" after the stored
        /// reasons. ExecuteLoadAllCommandAsync picks this entry as the default Reason.
        /// </summary>
        async Task<IEnumerable<HZP_Received_Unit_Reasons>> GetReaonsAsync()
        {
            List<HZP_Received_Unit_Reasons> m = (await StoreManager.Received_Unit_ReasonsStore.GetItemsAsync(false)).ToList();
            var tmpItem = new HZP_Received_Unit_Reasons { HZ_ReasonCode = "", HZ_Description = "Ok" };
            m.Add(tmpItem);
            return m;
        }

        ICommand loadAllCommand;
        public ICommand LoadAllCommand
        {
            get
            {
                return loadAllCommand ?? (loadAllCommand = new Command<bool>(async (force) => await ExecuteLoadAllCommandAsync(force)));
            }
        }
        /// <summary>
        /// Returns false without loading if a load is already running. Otherwise it returns true
        /// even when a fetch throws, because exceptions are caught and discarded, and any lists
        /// filled before the failure keep their items.
        /// </summary>
        public async Task<bool> ExecuteLoadAllCommandAsync(bool force=false)
        {
            if (IsBusy)
                return false;

            try
            {
                // force is reset to false here, so ForceRefreshCommand does the same work as a
                // normal load: only empty lists are fetched.
                force = false;
                IsBusy = true;

                if (UnitTypes.Count <= 0)
                {
                    UnitTypes.ReplaceRange(await getUnitTypes(force));
                }
                if (Printers.Count <= 0)
                {
                    Printers.ReplaceRange(await StoreManager.PrinterStore.GetItemsByZoneAsync(false, Globals.user.HZ_Zone));
                }
                if (Contractors.Count == 0)
                {
                    var tList = await StoreManager.Business_CardsStore.GetItemsAsync();
                    Contractors.ReplaceRange(tList.OrderBy(b => b.HZ_BusinessDescription));
                }
                if (Reasons.Count <= 0)
                {
                    Reasons.ReplaceRange(await GetReaonsAsync());
                    // Selects the first reason with an empty code. This is the appended "Ok" entry
                    // unless a stored reason also has an empty code and appears earlier in the
                    // list.
                    Reason = Reasons.Where(r => r.HZ_ReasonCode == "").FirstOrDefault();
                }
            }
            catch (Exception)
            {
            }
            finally
            {
                // IsBusy is cleared in finally so that a failed load does not block every later
                // call.
                IsBusy = false;
            }
            return true;
        }

        #endregion

    }
}
