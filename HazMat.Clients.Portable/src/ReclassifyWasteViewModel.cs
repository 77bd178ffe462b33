using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using System.Windows.Input;
using MvvmHelpers;
using Xamarin.Forms;
using HazMatDLL;
using HazMatDLL.SubRoutines;

using HazMat.DataObjects;
using HazMat.DataObjects.HelperObjects;
using HazMat.Utils.Helpers;

namespace HazMat.Clients.Portable
{
	/// <summary>
	/// View model of the reclassify applet. Units are scanned one at a time into StorageUnits,
	/// shown grouped by their last waste, and the selected ones are given the chosen waste code
	/// through Reclassify_Units.ReclassifyUnits; the reclassified units can then be labelled.
	/// </summary>
	public class ReclassifyWasteViewModel : ViewModelBase
	{
		/// <summary>
		/// The reclassify request, holding the applet parameters and the page's choices.
		/// </summary>
		public ReclassifyUnitObject reclassifyedUnits;

		public ObservableRangeCollection<Storage_Xref_Waste> StorageUnits { get; } = new ObservableRangeCollection<Storage_Xref_Waste>();
		public ObservableRangeCollection<GroupedStorageUnitCollection<string, Storage_Xref_Waste>> StorageUnitsGrouped { get; set; } = new ObservableRangeCollection<GroupedStorageUnitCollection<string, Storage_Xref_Waste>>();
		public ObservableRangeCollection<GroupedStorageUnitCollection<string, Storage_Xref_Waste>> StorageUnitsGroupedCopy { get; set; } = new ObservableRangeCollection<GroupedStorageUnitCollection<string, Storage_Xref_Waste>>();
		public ObservableRangeCollection<HZP_Waste_Master> WasteCodes { get; } = new ObservableRangeCollection<HZP_Waste_Master>();
		public ObservableRangeCollection<HZP_Printers> Printers { get; } = new ObservableRangeCollection<HZP_Printers>();

		/// <summary>
		/// The units that the last ReclassifyUnits reported as reclassified, to be labelled.
		/// </summary>
		public List<string> PrintableUnits { get; } = new List<string>();

		public ReclassifyWasteViewModel(INavigation navigation, List<HZP_MobileMenusAppletDetails> appParams)
			: base(navigation)
		{
			reclassifyedUnits = new ReclassifyUnitObject();
			reclassifyedUnits.reclassifiedUnits = new List<Storage_Xref_Waste>();
			// The user picks the new waste code from the list, so the waste is selected by search
			// unless the applet says otherwise; no default code unless the applet names one.
			reclassifyedUnits.gsWasteSelectionMode = (int)HZ5024.eWasteSelectionMode.BySearch;
			reclassifyedUnits.gsDefaultWasteCode = "";
			SetParams(appParams);
		}

		/// <summary>
		/// Parameter names are matched after trimming; flags are true only for an exact "YES".
		/// Names that are not recognised are ignored.
		/// </summary>
		private void SetParams(List<HZP_MobileMenusAppletDetails> appParams)
		{
			foreach (HZP_MobileMenusAppletDetails p in appParams)
			{
				switch (p.HZ_ParamName.Trim())
				{
					case ("ClassifyMode"):
						{
							int i = 0;
							int.TryParse(p.HZ_ParamValue.Trim(), out i);
							reclassifyedUnits.gsClassifyMode = i;
							break;
						}
					case ("WasteSelectionMode"):
						{
							int i = 0;
							int.TryParse(p.HZ_ParamValue.Trim(), out i);
							reclassifyedUnits.gsWasteSelectionMode = i;
							break;
						}
					case ("LabelFormat"):
						reclassifyedUnits.gsLabelFormat = p.HZ_ParamValue.Trim();
						break;
					case ("LabelType"):
						reclassifyedUnits.gsLabelType = p.HZ_ParamValue.Trim();
						break;
					case ("NumLabels"):
						{
							// A value that does not parse leaves the count unset.
							int i = 0;
							if (int.TryParse(p.HZ_ParamValue.Trim(), out i))
								reclassifyedUnits.giNumLabels = i;
							break;
						}
					case ("Printer"):
						reclassifyedUnits.gsPrinter = p.HZ_ParamValue.Trim();
						break;
					case ("ProcessingActivity"):
						reclassifyedUnits.gsProcessingActivity = p.HZ_ParamValue.Trim();
						break;
					case ("DefaultWasteCode"):
						reclassifyedUnits.gsDefaultWasteCode = p.HZ_ParamValue.Trim();
						break;
					case ("SetWasteDate"):
						reclassifyedUnits.gbSetWasteDate = (p.HZ_ParamValue.Trim() == "YES");
						break;
					case ("USEPAReClassify"):
						reclassifyedUnits.gbUSEPAReClassify = (p.HZ_ParamValue.Trim() == "YES");
						break;
					case ("OfferTrackingIDPrint"):
						reclassifyedUnits.gbOfferTrackingIDPrint = (p.HZ_ParamValue.Trim() == "YES");
						break;
					case ("AllPrintersForSite"):
						reclassifyedUnits.gbAllPrintersForSite = (p.HZ_ParamValue.Trim() == "YES");
						break;
					case ("OnlyUpdateUnit"):
						reclassifyedUnits.gbOnlyUpdateUnit = (p.HZ_ParamValue.Trim() == "YES");
						break;
					case ("LimitInHouse"):
						reclassifyedUnits.gbLimitInHouse = (p.HZ_ParamValue.Trim() == "YES");
						break;
					case ("LimitMixed"):
						reclassifyedUnits.gbLimitMixed = (p.HZ_ParamValue.Trim() == "YES");
						break;
					default:
						break;
				}
			}
		}

		/// <summary>
		/// The units the page selected for reclassification.
		/// </summary>
		public List<Storage_Xref_Waste> ReclassifiedUnits
		{
			get
			{
				return reclassifyedUnits.reclassifiedUnits;
			}

			set
			{
				if (reclassifyedUnits.reclassifiedUnits != value)
				{
					reclassifyedUnits.reclassifiedUnits = value;
					OnPropertyChanged("ReclassifiedUnits");
				}
			}
		}

		/// <summary>
		/// The waste code the units are reclassified to.
		/// </summary>
		public HZP_Waste_Master WasteCode
		{
			get
			{
				return reclassifyedUnits.ToWasteCode;
			}

			set
			{
				if (reclassifyedUnits.ToWasteCode != value)
				{
					reclassifyedUnits.ToWasteCode = value;
					OnPropertyChanged("WasteCode");
				}
			}
		}

		public HZP_Printers StorageUnitPrinter
		{
			get
			{
				return reclassifyedUnits.Printer;
			}

			set
			{
				if (reclassifyedUnits.Printer != value)
				{
					reclassifyedUnits.Printer = value;
					OnPropertyChanged("StorageUnitPrinter");
				}
			}
		}

		public int NumLabels
		{
			get
			{
				return reclassifyedUnits.NumLabels;
			}

			set
			{
				if (reclassifyedUnits.NumLabels != value)
				{
					reclassifyedUnits.NumLabels = value;
					OnPropertyChanged("NumLabels");
				}
			}
		}

		public string Filter { get; set; }

		/// <summary>
		/// The ship date of the last scanned unit when it has been shipped; such a unit is not
		/// added to the list.
		/// </summary>
		private DateTime? dateTimeShipped;
		public DateTime? DateTimeShipped
		{
			get
			{
				return dateTimeShipped;
			}
			set
			{
				SetProperty(ref dateTimeShipped, value, "DateTimeShipped");
			}
		}

		/// <summary>
		/// True when the last scanned unit was not found.
		/// </summary>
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

		/// <summary>
		/// Reclassifies the units in ReclassifiedUnits for the signed-in user. Reclassify_Units
		/// returns one message per unit, carrying the unit in ErrorTargetID, and a summary last;
		/// the units whose message has Type 0 become the PrintableUnits.
		/// </summary>
		public async Task<List<Msg_Action>> ReclassifyUnits()
		{
			var msgs = await new Reclassify_Units().ReclassifyUnits(reclassifyedUnits, Globals.user);

			PrintableUnits.Clear();
			PrintableUnits.AddRange(msgs.Where(m => m.Type == 0 && !string.IsNullOrEmpty(m.ErrorTargetID)).Select(m => m.ErrorTargetID).Distinct());

			return msgs;
		}

		/// <summary>
		/// Prints the unit labels of one unit on the chosen printer, with the applet's label type
		/// and format; a missing printer, type or format is passed on as an empty string.
		/// </summary>
		public async Task<Msg_Action> PrintLabels(string UnitId)
		{
			PrintLablesForWaste printLablesForWaste = new PrintLablesForWaste();
			string UnitPrinter = "";
			string LabelType = "";
			string FormatNameToUse = "";

			if (reclassifyedUnits.Printer != null)
				UnitPrinter = reclassifyedUnits.Printer.HZ_Printer;

			if (reclassifyedUnits.gsLabelType != null)
				LabelType = reclassifyedUnits.gsLabelType;

			if (reclassifyedUnits.gsLabelFormat != null)
				FormatNameToUse = reclassifyedUnits.gsLabelFormat;

			return await printLablesForWaste.PrintLabels(UnitId, Globals.user.HZ_Site, UnitPrinter, LabelType, FormatNameToUse, reclassifyedUnits.NumLabels, "", 0, "", cEnums.eTypeOfClassification.ReClassify);
		}

		/// <summary>
		/// async void, so callers cannot await it. Sync runs when auto-sync is "Y" and the
		/// connection is not cellular, or cellular with cellular sync "Y".
		/// </summary>
		public async void SyncCreated()
		{
			IConnection connService = DependencyService.Get<IConnection>(DependencyFetchTarget.GlobalInstance);

			if (Globals.AutoSyncAfterTrans_YN == "Y")
			{
				if ((Globals.AllowSyncOnCellular_YN == "Y" && connService.ActiveConnectionType() == ConnectionTypes.Cellular) ||
				   (connService.ActiveConnectionType() != ConnectionTypes.Cellular))
				{
					await StoreManager.Client_NextIDsStore.SyncAsync();
					await StoreManager.StorageUnitStore.SyncAsync();
					await StoreManager.TrackingidStore.SyncAsync();
					await StoreManager.SystemHistoryStore.SyncAsync();
				}
			}
		}

		/// <summary>
		/// Loads the waste codes the first time and selects the one with this code, ignoring case
		/// and outer spaces; no match clears WasteCode and returns false.
		/// </summary>
		public async Task<bool> setWasteCodeByString(string wasteCode)
		{
			if (WasteCodes.Count <= 0)
			{
				WasteCodes.ReplaceRange(await getWasteCodes(false));
			}

			WasteCode = WasteCodes.Where(wc => wc.HZ_Waste.ToUpper().Trim() == wasteCode.ToUpper().Trim()).FirstOrDefault();

			if (WasteCode == null)
				return false;
			else
				return true;
		}

		/// <summary>
		/// Loads the printers the first time, of the whole site with AllPrintersForSite and of the
		/// user's zone otherwise, and selects the one with this name.
		/// </summary>
		public async Task<bool> setStorageUnitPrinterByString(string printer)
		{
			if (Printers.Count <= 0)
			{
				Printers.ReplaceRange(await getPrinters(false));
			}

			StorageUnitPrinter = Printers.Where(u => u.HZ_Printer.ToUpper().Trim() == printer.ToUpper().Trim()).FirstOrDefault();

			if (StorageUnitPrinter == null)
				return false;
			else
				return true;
		}

		/// <summary>
		/// Looks up the unit named by Filter and adds it, selected, to StorageUnits. An unknown unit
		/// sets NoSessionsFound and a shipped one sets DateTimeShipped, and neither is added; a unit
		/// already in the list is not added twice. A forced lookup pulls the unit from the server
		/// first.
		/// </summary>
		public async Task ExecuteFilterStorageUnitsAsync(bool force = false)
		{
			IsBusy = true;
			NoSessionsFound = false;
			DateTimeShipped = null;

			if (!string.IsNullOrEmpty(Filter))
			{
				var unit = await getStorageUnitByString(Filter, force);

				if (unit == null)
				{
					NoSessionsFound = true;
				}
				else if (unit.HZ_DateTimeShipped != null)
				{
					DateTimeShipped = unit.HZ_DateTimeShipped;
				}
				else if (!StorageUnits.Any(su => su.HZ_Unit.ToUpper().Trim() == unit.HZ_Unit.ToUpper().Trim()))
				{
					StorageUnits.Add(unit);
				}
			}

			SortUnits();
			IsBusy = false;
		}

		/// <summary>
		/// Groups the units by waste for the list and its copy.
		/// </summary>
		public void SortUnits()
		{
			StorageUnitsGrouped.ReplaceRange(StorageUnits.FilterAndGroupByWaste());
			StorageUnitsGroupedCopy.ReplaceRange(StorageUnits.FilterAndGroupByWaste());
		}

		ICommand loadStorageUntisCommand;

		/// <summary>
		/// Loads the waste code and printer lists while they are empty and regroups the units.
		/// </summary>
		public ICommand LoadStorageUntisCommand => loadStorageUntisCommand ??
			(loadStorageUntisCommand = new Command<bool>(async (f) => await ExecuteLoadStorageUntisAsync(f)));

		async Task<bool> ExecuteLoadStorageUntisAsync(bool force = false)
		{
			if (IsBusy)
				return false;

			try
			{
				IsBusy = true;

				if (WasteCodes.Count <= 0)
				{
					WasteCodes.ReplaceRange(await getWasteCodes(force));
				}
				if (Printers.Count <= 0)
				{
					Printers.ReplaceRange(await getPrinters(force));
				}

				SortUnits();
			}
			catch (Exception)
			{
			}
			finally
			{
				IsBusy = false;
			}

			return true;
		}

		async Task<IEnumerable<HZP_Waste_Master>> getWasteCodes(bool force)
		{
			var wcList = await StoreManager.WasteMasterStore.GetWasteProfilesForUserSiteOrNotSiteSpecific(force, reclassifyedUnits.gbLimitInHouse, reclassifyedUnits.gbLimitMixed);
			return wcList.OrderBy(w => w.HZ_Description).ToList();
		}

		async Task<IEnumerable<HZP_Printers>> getPrinters(bool force)
		{
			if (reclassifyedUnits.gbAllPrintersForSite)
				return await StoreManager.PrinterStore.GetItemsAsync(force);
			else
				return await StoreManager.PrinterStore.GetItemsByZoneAsync(force, Globals.user.HZ_Zone);
		}

		/// <summary>
		/// The unit with this code as a list row, switched on, or null when no unit matches. Only
		/// the first match is used.
		/// </summary>
		async Task<Storage_Xref_Waste> getStorageUnitByString(string storageUnit, bool force)
		{
			var UnitObject = (await StoreManager.StorageUnitStore.GetStorageUnitsByUnit(force, storageUnit, false)).FirstOrDefault();
			if (UnitObject == null)
			{
				return null;
			}

			var row = (await StorageUnitRowsAsync(new List<HZP_Storage_Units> { UnitObject })).First();
			row.IsMoving = true;
			return row;
		}
	}
}
