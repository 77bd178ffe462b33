/*
 * Backs a label reprint screen. The constructor copies applet parameters into one shared
 * ReprintLabelObject, the bindable properties read and write that same object, and PrintLabels
 * passes its printer, label format, quantity and hazard choice to HazMatDLL.PrintLablesForWaste.
 * Callers turn typed text into a unit and a printer through setStorageUnitByString and
 * setStorageUnitPrinterByString, and PrintLabels sends an empty printer name when none has been
 * matched. The printer list is loaded for the whole site or for the user's zone, and it is reused
 * while it holds any entries. SyncCreated can push the storage unit, tracking and history stores
 * after a transaction.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using System.Windows.Input;

using Xamarin.Forms;

using MvvmHelpers;

using HazMat.Utils;
using HazMat.Utils.Helpers;
using HazMat.DataObjects;
using HazMat.DataObjects.HelperObjects;
using HazMat.DataStore.Abstractions;

namespace HazMat.Clients.Portable
{
    public class ReprintLabelViewModel : ViewModelBase
    {
        HazMatDLL.cRetval retval;

        /// <summary>
        /// All screen state lives here, and the properties below only wrap it. Writing to its
        /// fields directly raises no change notification.
        /// </summary>
        public ReprintLabelObject reprintLabel;

        /// <summary>
        /// Both loaders fill this only when it is empty, so after the first successful load it
        /// keeps its contents for the life of the view model.
        /// </summary>
        public ObservableRangeCollection<HZP_Printers> Printers { get; } = new ObservableRangeCollection<HZP_Printers>();

        /// <summary>
        /// SetParams runs before any property is read, so the parameter flags are already set when
        /// the page first binds or loads printers.
        /// </summary>
        public ReprintLabelViewModel(INavigation navigation, List<HZP_MobileMenusAppletDetails> appParams)
            : base(navigation)
        {
            reprintLabel = new ReprintLabelObject();
            SetParams(appParams);
        }

        public async Task<Msg_Action> PrintLabels(string UnitId)
        {
            HazMatDLL.PrintLablesForWaste newUnitPrint = new HazMatDLL.PrintLablesForWaste();

            string cPrinter = "";
            string cFLAGInternalExternalLabel = "";
            string cLabelFormatName = "";

            // A missing printer or format becomes an empty string, so the print call never
            // receives null for these two arguments.
            if (reprintLabel.StorageUnitPrinter != null)
            {
                cPrinter = reprintLabel.StorageUnitPrinter.HZ_Printer;
            }

            if (reprintLabel.gsParamLabelFormatName != null)
            {
                cLabelFormatName = reprintLabel.gsParamLabelFormatName;
            }

            // Trans is used unless the SetTopHazLastWaste parameter was exactly "YES", in which
            // case HighestHaz is sent.
            HazMatDLL.cEnums.eTypeOfClassification classification = HazMatDLL.cEnums.eTypeOfClassification.Trans; //default

            if (reprintLabel.gbSetTopHazard)
            {
                classification = HazMatDLL.cEnums.eTypeOfClassification.HighestHaz;
            }

            // The label count comes from the bound NumberOfUnitLabels value. The remaining
            // trailing arguments are fixed values.
            return await newUnitPrint.PrintLabels(UnitId, Globals.user.HZ_Site, cPrinter
                                                , reprintLabel.gsParamFLAGInternalExternalLabel
                                                , cLabelFormatName
                                                , reprintLabel.NumberOfUnitLabels, cFLAGInternalExternalLabel
                                                , 0, "", classification, false, "", "");
        }

        /// <summary>
        /// Declared async void, so callers cannot await it or see when the syncs finish.
        /// </summary>
        public async void SyncCreated()
        {
            IConnection _Connection;

            _Connection = DependencyService.Get<IConnection>();  // The Key to connections.

            // Anything other than an exact "Y" turns auto-sync off, including "y" or an empty
            // value.
            if (Globals.AutoSyncAfterTrans_YN != "Y")
            {
                return;
            }

            // && binds tighter than ||, so the stores sync either on Cellular when
            // AllowSyncOnCellular_YN is "Y", or on any connection type other than Cellular.
            if ((Globals.AllowSyncOnCellular_YN == "Y") && (_Connection.ActiveConnectionType() == ConnectionTypes.Cellular)
                || (_Connection.ActiveConnectionType() != ConnectionTypes.Cellular))
            {
                // The three stores sync one after another, and each waits for the previous one to
                // complete.
                await StoreManager.StorageUnitStore.SyncAsync();
                await StoreManager.TrackingidStore.SyncAsync();
                await StoreManager.SystemHistoryStore.SyncAsync();
            }
        }

        #region Properties
        /// <summary>
        /// The setter compares references and raises PropertyChanged only when a different printer
        /// object is assigned.
        /// </summary>
        public HZP_Printers StorageUnitPrinter
        {
            get { return reprintLabel.StorageUnitPrinter; }
            set
            {
                if (reprintLabel.StorageUnitPrinter != value)
                {
                    reprintLabel.StorageUnitPrinter = value;
                    OnPropertyChanged("StorageUnitPrinter");
                }
            }
        }

        public int NumberOfUnitLabels
        {
            get { return reprintLabel.NumberOfUnitLabels; }
            set
            {
                if (reprintLabel.NumberOfUnitLabels != value)
                {
                    reprintLabel.NumberOfUnitLabels = value;
                    OnPropertyChanged("NumberOfUnitLabels");
                }
            }
        }

        public String StorageUnit
        {
            get { return reprintLabel.storageUnit; }
            set
            {
                if (reprintLabel.storageUnit != value)
                {
                    reprintLabel.storageUnit = value;
                    OnPropertyChanged("StorageUnit");
                }
            }
        }

        /// <summary>
        /// Unlike the other properties, this setter raises no PropertyChanged.
        /// </summary>
        public HZP_Storage_Units StorageUnitObject
        {
            get { return reprintLabel.storageUnitObject; }
            set
            {
                if (reprintLabel.storageUnitObject != value)
                {
                    reprintLabel.storageUnitObject = value;
                }
            }
        }

        #endregion

        /// <summary>
        /// Names are trimmed and matched with case, and unknown names are ignored. If a name
        /// appears twice, the later value wins. The flag parameters are true only for exactly
        /// "YES", so "yes" gives false.
        /// </summary>
        private void SetParams(List<HZP_MobileMenusAppletDetails> appParams)
        {
            foreach (var p in appParams)
            {
                switch (p.HZ_ParamName.Trim())
                {
                    case "LABELFORMAT":
                        reprintLabel.gsParamLabelFormatName = p.HZ_ParamValue.Trim();
                        break;
                    case "LABELQTY":
                        // short.TryParse sets its out value to 0 on failure, so the starting 1
                        // does not survive. For example, "3" gives 3, while "abc" or "70000"
                        // (beyond short range) gives 0.
                        short shResult = 1;
                        short.TryParse(p.HZ_ParamValue.Trim(), out shResult);
                        reprintLabel.giParamNumOfUnitLabels = shResult;
                        break;
                    case "LABELTYPEIE":
                        reprintLabel.gsParamFLAGInternalExternalLabel = p.HZ_ParamValue.Trim();
                        break;
                    case "PRINTER":
                        reprintLabel.gsPrinterToUse = p.HZ_ParamValue.Trim();
                        break;
                    case "UNIT":
                        reprintLabel.gsUnitToUse = p.HZ_ParamValue.Trim();
                        break;
                    case "OFFERTOREPRINT":
                        if (p.HZ_ParamValue.Trim() == "YES")
                        {
                            reprintLabel.gbOfferReprint = true;
                        }
                        else
                        {
                            reprintLabel.gbOfferReprint = false;
                        }
                        break;
                    case "AllPrintersForSite":
                        if (p.HZ_ParamValue.Trim() == "YES")
                        {
                            reprintLabel.gbPrintersForAllSite = true;
                        }
                        else
                        {
                            reprintLabel.gbPrintersForAllSite = false;
                        }
                        break;
                    case "SetTopHazLastWaste":
                        if (p.HZ_ParamValue.Trim() == "YES")
                        {
                            reprintLabel.gbSetTopHazard = true;
                        }
                        else
                        {
                            reprintLabel.gbSetTopHazard = false;
                        }
                        break;
                }
            }
        }

        /// <summary>
        /// Takes the first unit the store returns. When nothing matches, StorageUnitObject becomes
        /// null but StorageUnit keeps its previous text, and the method returns false.
        /// </summary>
        public async Task<bool> setStorageUnitByString(string storageUnit)
        {
            var item = await StoreManager.StorageUnitStore.GetStorageUnitsByUnit(false, storageUnit, false);

            StorageUnitObject = item.FirstOrDefault();

            if (StorageUnitObject == null) { return false; }

            StorageUnit = storageUnit;

            return true;
        }

        /// <summary>
        /// Loads printers the same way as ExecuteLoadAllCommandAsync if the list is empty. The
        /// match upper-cases and trims the stored name but only upper-cases the input, so a stored
        /// "lab1 " matches "LAB1" but not " lab1". When nothing matches, a previously chosen
        /// printer is cleared.
        /// </summary>
        public async Task<bool> setStorageUnitPrinterByString(string printer)
        {
            if (Printers.Count <= 0)
            {
                if (reprintLabel.gbPrintersForAllSite)
                {
                    Printers.ReplaceRange(await StoreManager.PrinterStore.GetItemsAsync(false));
                }
                else
                {
                    Printers.ReplaceRange(await StoreManager.PrinterStore.GetItemsByZoneAsync(false, Globals.user.HZ_Zone));
                }
            }

            // The first printer with a matching name is chosen, so duplicate names resolve to the
            // earlier entry in the list.
            StorageUnitPrinter = Printers.Where(u => u.HZ_Printer.ToUpper().Trim() == printer.ToUpper()).FirstOrDefault();

            if (StorageUnitPrinter == null) { return false; }

            return true;
        }

        #region Commands

        /// <summary>
        /// The command is created on first access and cached, so bindings always receive the same
        /// instance.
        /// </summary>
        public ICommand ForceRefreshCommand
        {
            get
            {
                return forceRefreshCommand ??
                       (forceRefreshCommand = new Command(async () => await ExecuteForceRefreshCommandAsync()));
            }
        }
        private ICommand forceRefreshCommand;

        /// <summary>
        /// Runs the same loader as LoadAllCommand and is therefore subject to the same IsBusy guard
        /// and load-once rule.
        /// </summary>
        private async Task ExecuteForceRefreshCommandAsync()
        {
            await ExecuteLoadAllCommandAsync(true);
        }

        private async Task<IEnumerable<HZP_Printers>> getPrinters(bool force)
        {
            return await StoreManager.PrinterStore.GetItemsAsync(false);
        }

        public ICommand LoadAllCommand
        {
            get
            {
                // The command takes a bool parameter, which is forwarded to
                // ExecuteLoadAllCommandAsync.
                return loadAllCommand ??
                    (loadAllCommand = new Command<bool>(async (force) => await ExecuteLoadAllCommandAsync(force)));
            }
        }
        private ICommand loadAllCommand;

        /// <summary>
        /// Returns false only when another load is already running. Otherwise it returns true once
        /// the attempt ends, because any exception from the store is caught here.
        /// </summary>
        public async Task<bool> ExecuteLoadAllCommandAsync(bool force = false)
        {
            if (IsBusy)
                return false;

            try
            {
                force = false;

                IsBusy = true;

                // gbPrintersForAllSite comes from the AllPrintersForSite parameter. Site-wide
                // printers are loaded when it is true, and only the printers in the user's zone
                // otherwise.
                if (reprintLabel.gbPrintersForAllSite)
                {
                    if (Printers.Count <= 0)
                    {
                        Printers.ReplaceRange(await StoreManager.PrinterStore.GetItemsAsync(false));
                    }
                }
                else
                {
                    if (Printers.Count <= 0)
                    {
                        Printers.ReplaceRange(await StoreManager.PrinterStore.GetItemsByZoneAsync(false, Globals.user.HZ_Zone));
                    }
                }
            }
            catch (Exception)
            {
            }
            finally
            {
                // Clearing IsBusy in finally means a failed load does not block later calls.
                IsBusy = false;
            }

            return true;
        }

        #endregion
    }
}
