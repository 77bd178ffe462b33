using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using System.Windows.Input;
using MvvmHelpers;
using Xamarin.Forms;
using HazMatDLL;

using HazMat.DataObjects;
using HazMat.DataObjects.HelperObjects;
using static HazMat.DataObjects.HelperObjects.Enums;
using HazMat.Utils.Helpers;

namespace HazMat.Clients.Portable
{
	/// <summary>
	/// View model of the quantify applet. The user scans one unit, enters its new total weight or
	/// volume (or a percentage), and Quantify_Waste.QuantifyWaste overwrites the quantities of the
	/// waste in the unit with it; the unit's labels can then be printed. All form state lives in
	/// quantifyWaste, which the pages read directly.
	/// </summary>
	public class QuantifyViewModel : ViewModelBase
	{
		public QuantifyObject quantifyWaste;

		public ObservableRangeCollection<Storage_Xref_Waste> StorageUnits { get; } = new ObservableRangeCollection<Storage_Xref_Waste>();
		public ObservableRangeCollection<Storage_Xref_Waste> SourceTrackedObjects { get; } = new ObservableRangeCollection<Storage_Xref_Waste>();
		public ObservableRangeCollection<Storage_Xref_Waste> SourceTrackedObjectsGrouped { get; } = new ObservableRangeCollection<Storage_Xref_Waste>();
		public ObservableRangeCollection<HZT_UOM_Types> UOM_Types { get; } = new ObservableRangeCollection<HZT_UOM_Types>();
		public ObservableRangeCollection<HZP_Scales> Scales { get; } = new ObservableRangeCollection<HZP_Scales>();
		public ObservableRangeCollection<HZP_Printers> Printers { get; } = new ObservableRangeCollection<HZP_Printers>();

		public QuantifyViewModel(INavigation navigation, List<HZP_MobileMenusAppletDetails> appParams)
			: base(navigation)
		{
			quantifyWaste = new QuantifyObject();
			quantifyWaste.QuantifiedStatusOfWasteInUnit = eUnitWasteQuantifiedStatus.ContainsNoTrackedItem;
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
					case ("PROMPTFORWASTEDATE"):
						quantifyWaste.gbPROMPTFORWASTEDATE = (p.HZ_ParamValue.Trim() == "YES");
						break;
					case ("DEFAULTUOM"):
						quantifyWaste.gsDEFAULTUOM = p.HZ_ParamValue.Trim();
						break;
					case ("EXTERNALLABEL"):
						quantifyWaste.gsEXTERNALLABEL = p.HZ_ParamValue.Trim();
						break;
					case ("LABELFORMAT"):
						quantifyWaste.gsLABELFORMAT = p.HZ_ParamValue.Trim();
						break;
					case ("NUMOFLABELS"):
						{
							// A value that does not parse leaves the count at 0.
							int i = 0;
							int.TryParse(p.HZ_ParamValue.Trim(), out i);
							quantifyWaste.giNUMOFLABELS = i;
							break;
						}
					case ("PRINTER"):
						quantifyWaste.gsPRINTER = p.HZ_ParamValue.Trim();
						break;
					case ("PRINTERMAYNOTCHANGE"):
						quantifyWaste.gbPRINTERMAYNOTCHANGE = (p.HZ_ParamValue.Trim() == "YES");
						break;
					case ("SCALES"):
						quantifyWaste.gsSCALES = p.HZ_ParamValue.Trim();
						break;
					case ("SCALESMAYNOTCHANGE"):
						quantifyWaste.gbSCALESMAYNOTCHANGE = (p.HZ_ParamValue.Trim() == "YES");
						break;
					case ("TAREINCLUDED"):
						// The weight entered includes the tare unless the user or a scale says
						// otherwise.
						quantifyWaste.gbTAREINCLUDED = (p.HZ_ParamValue.Trim() == "YES");
						quantifyWaste.IncTare = quantifyWaste.gbTAREINCLUDED;
						break;
					case ("UOMMAYNOTCHANGE"):
						quantifyWaste.gbUOMMAYNOTCHANGE = (p.HZ_ParamValue.Trim() == "YES");
						break;
					case ("OFFERTOREPRINT"):
						quantifyWaste.gbOFFERTOREPRINT = (p.HZ_ParamValue.Trim() == "YES");
						break;
					case ("DISPOSALROUTECHECK"):
						quantifyWaste.gbDISPOSALROUTECHECK = (p.HZ_ParamValue.Trim() == "YES");
						break;
					case ("HIDESCALESBUTTON"):
						quantifyWaste.gbHIDESCALESBUTTON = (p.HZ_ParamValue.Trim() == "YES");
						break;
					case ("ALLOWPERCENTESTIMATE"):
						quantifyWaste.gbALLOWPERCENTESTIMATE = (p.HZ_ParamValue.Trim() == "YES");
						break;
					case ("DEFPROMPTEXACTQTY"):
						quantifyWaste.gbDEFPROMPTEXACTQTY = (p.HZ_ParamValue.Trim() == "YES");
						break;
					case ("WarnIfQuantified"):
						quantifyWaste.gbWarnIfQuantified = (p.HZ_ParamValue.Trim() == "YES");
						break;
					case ("AllPrintersForSite"):
						quantifyWaste.gbAllPrintersForSite = (p.HZ_ParamValue.Trim() == "YES");
						break;
					case ("ApportionWeightEqually"):
						quantifyWaste.PARAM_ApportionWeightEqually = (p.HZ_ParamValue.Trim() == "YES");
						break;
					default:
						break;
				}
			}
		}

		#region the quantify operation

		/// <summary>
		/// Quantifies the unit for the signed-in user with the quantity worked out in
		/// QtyToTransact: Quantify_Waste checks the load limit, overwrites the waste quantities
		/// proportionally, records the history and sets the unit's age from ComplianceDate. The
		/// last message has Type 0 when the operation succeeded.
		/// </summary>
		public async Task<List<Msg_Action>> QuantifyWaste()
		{
			calculateQtyToTransact();
			return await new Quantify_Waste().QuantifyWaste(quantifyWaste, Globals.user);
		}

		/// <summary>
		/// Prints the unit labels on the chosen printer with the applet's label type and format; a
		/// missing printer, type or format is passed on as an empty string.
		/// </summary>
		public async Task<Msg_Action> PrintLabels(string UnitId, string TrackingID)
		{
			PrintLablesForWaste printLablesForWaste = new PrintLablesForWaste();
			string UnitPrinter = "";
			string LabelType = "";
			string FormatNameToUse = "";

			if (quantifyWaste.StorageUnitPrinter != null)
				UnitPrinter = quantifyWaste.StorageUnitPrinter.HZ_Printer;

			if (quantifyWaste.gsEXTERNALLABEL != null)
				LabelType = quantifyWaste.gsEXTERNALLABEL;

			if (quantifyWaste.gsLABELFORMAT != null)
				FormatNameToUse = quantifyWaste.gsLABELFORMAT;

			return await printLablesForWaste.PrintLabels(UnitId, Globals.user.HZ_Site, UnitPrinter, LabelType, FormatNameToUse, quantifyWaste.NumOfLabeles, "", 0, TrackingID);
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

		#endregion

		#region the unit

		public string StorageUnit
		{
			get
			{
				return quantifyWaste.Unit;
			}

			set
			{
				if (quantifyWaste.Unit != value)
				{
					quantifyWaste.Unit = value;
					OnPropertyChanged("StorageUnit");
				}
			}
		}

		/// <summary>
		/// Setting a unit reads the quantified status of the waste in it; clearing it also clears
		/// the unit's type and zone.
		/// </summary>
		public HZP_Storage_Units StorageUnitObject
		{
			get
			{
				return quantifyWaste.StorageUnitObject;
			}

			set
			{
				if (quantifyWaste.StorageUnitObject != value)
				{
					quantifyWaste.StorageUnitObject = value;

					if (value == null)
					{
						quantifyWaste.QuantifiedStatusOfWasteInUnit = eUnitWasteQuantifiedStatus.ContainsNoTrackedItem;
						quantifyWaste.unitTypeObject = null;
						quantifyWaste.zoneObject = null;
						quantifyWaste.zoneTypeObject = null;
					}
					else
					{
						eUnitWasteQuantifiedStatus val = eUnitWasteQuantifiedStatus.ContainsNoTrackedItem;
						cUnit.Unit_WhatIsQuantifiedStatusOfWasteInUnit(value.HZ_Unit, ref val);
						quantifyWaste.QuantifiedStatusOfWasteInUnit = val;
					}

					OnPropertyChanged("StorageUnitObject");
					OnPropertyChanged("TareWeightText");
					calculateQtyToTransact();
				}
			}
		}

		public DateTime? ComplianceDate
		{
			get
			{
				return quantifyWaste.ComplianceDate;
			}

			set
			{
				if (quantifyWaste.ComplianceDate != value)
				{
					quantifyWaste.ComplianceDate = value;
					OnPropertyChanged("ComplianceDate");
				}
			}
		}

		/// <summary>
		/// Looks the unit up and sets it with its unit type, zone and zone type; returns false and
		/// clears the unit when none matches. Only the first match is used.
		/// </summary>
		public async Task<bool> setStorageUnitByString(string storageUnit)
		{
			var unit = (await StoreManager.StorageUnitStore.GetStorageUnitsByUnit(false, storageUnit, false)).FirstOrDefault();

			if (unit == null)
			{
				StorageUnitObject = null;
				return false;
			}

			var unitTypes = await StoreManager.StorageUnitTypeStore.GetItemsAsync(false);
			quantifyWaste.unitTypeObject = unitTypes.Where(t => t.HZ_UnitType.ToUpper().Trim() == (unit.HZ_UnitType ?? "").ToUpper().Trim()).FirstOrDefault();

			quantifyWaste.zoneObject = (await StoreManager.ZoneStore.GetZoneByString(unit.HZ_Zone)).FirstOrDefault();
			quantifyWaste.zoneTypeObject = quantifyWaste.zoneObject == null ? null : await StoreManager.ZoneTypesStore.GetZoneTypeByName(quantifyWaste.zoneObject.HZ_ZoneType);

			StorageUnit = unit.HZ_Unit;
			StorageUnitObject = unit;
			return true;
		}

		/// <summary>
		/// True when the unit's type is a bulk type.
		/// </summary>
		public bool IsABulkContainer()
		{
			if (quantifyWaste.unitTypeObject != null && quantifyWaste.unitTypeObject.HZ_IsBulk_YN != null && quantifyWaste.unitTypeObject.HZ_IsBulk_YN.ToUpper().Trim() == "Y")
				return true;
			return false;
		}

		/// <summary>
		/// True when the unit's zone is of an accumulation zone type.
		/// </summary>
		public bool IsAnAccumulationZone()
		{
			if (quantifyWaste.zoneTypeObject != null && quantifyWaste.zoneTypeObject.HZ_AccumulationZone_YN != null && quantifyWaste.zoneTypeObject.HZ_AccumulationZone_YN.ToUpper().Trim() == "Y")
				return true;
			return false;
		}

		public string SourceFilter { get; set; }

		ICommand loadSourceTrackingidsCommand;

		/// <summary>
		/// Loads the tracked items of the unit in SourceFilter, and their totals per waste.
		/// </summary>
		public ICommand LoadSourceTrackingidsCommand => loadSourceTrackingidsCommand ??
			(loadSourceTrackingidsCommand = new Command<bool>(async (f) => await ExecuteLoadSourceTrackingidsAsync(f)));

		async Task<bool> ExecuteLoadSourceTrackingidsAsync(bool force = false)
		{
			if (string.IsNullOrWhiteSpace(SourceFilter))
			{
				SourceTrackedObjects.ReplaceRange(new List<Storage_Xref_Waste>());
				SourceTrackedObjectsGrouped.ReplaceRange(new List<Storage_Xref_Waste>());
				return false;
			}

			var trackingids = (await StoreManager.TrackingidStore.GetTrackingidsForStorageUnit(SourceFilter, force)).ToList();
			var wastes = new List<HZP_Waste_Master>();
			foreach (string wasteCode in trackingids.Select(t => t.HZ_Waste).Where(w => !string.IsNullOrEmpty(w)).Distinct())
			{
				var profile = await StoreManager.WasteMasterStore.GetItemByWasteCode(wasteCode);
				if (profile != null)
					wastes.Add(profile);
			}

			var unit = StorageUnitObject;
			SourceTrackedObjects.ReplaceRange((from t in trackingids
											   join w in wastes on t.HZ_Waste equals w.HZ_Waste into gw
											   from waste in gw.DefaultIfEmpty()
											   select new Storage_Xref_Waste()
											   {
												   HZ_InstallationCode = t.HZ_InstallationCode,
												   HZ_Trackingid = t.HZ_Trackingid,
												   HZ_Waste = t.HZ_Waste,
												   HZ_Description = waste == null ? string.Empty : waste.HZ_Description,
												   HZ_HazardClass = waste == null ? string.Empty : waste.HZ_HazardClass,
												   HZ_Unit = t.HZ_Unit,
												   HZ_UnitType = unit == null ? null : unit.HZ_UnitType,
												   HZ_Site = unit == null ? null : unit.HZ_Site,
												   HZ_Zone = unit == null ? null : unit.HZ_Zone,
												   HZ_Location = unit == null ? null : unit.HZ_Location,
												   HZ_DateTimeCompliance = unit == null ? null : unit.HZ_DateTimeCompliance,
												   HZ_Qty = t.HZ_Qty + " " + t.HZ_OriginalUOM,
												   HZ_QtyFigure = t.HZ_Qty ?? 0,
												   HZ_UOM = t.HZ_OriginalUOM ?? "",
												   IsVisible = true
											   }).ToList());

			SourceTrackedObjectsGrouped.ReplaceRange(SourceTrackedObjects.FilterAndSumByWaste());
			return true;
		}

		#endregion

		#region the quantity

		/// <summary>
		/// The weight, volume or percentage entered, in UOM.
		/// </summary>
		public double WasteQty
		{
			get
			{
				return quantifyWaste.Qty;
			}

			set
			{
				if (quantifyWaste.Qty != value)
				{
					quantifyWaste.Qty = value;
					OnPropertyChanged("WasteQty");
				}
				calculateQtyToTransact();
			}
		}

		public HZT_UOM_Types UOM
		{
			get
			{
				return quantifyWaste.UOM;
			}

			set
			{
				if (quantifyWaste.UOM != value)
				{
					quantifyWaste.UOM = value;
					OnPropertyChanged("UOM");
					calculateQtyToTransact();
				}
			}
		}

		/// <summary>
		/// True when the weight entered includes the unit's tare, which is then deducted.
		/// </summary>
		public bool IncTare
		{
			get
			{
				return quantifyWaste.IncTare;
			}

			set
			{
				if (quantifyWaste.IncTare != value)
				{
					quantifyWaste.IncTare = value;
					OnPropertyChanged("IncTare");
					calculateQtyToTransact();
				}
			}
		}

		/// <summary>
		/// 0 when WasteQty is a weight or volume, 1 when it is an estimate in percent of the unit's
		/// maximum capacity.
		/// </summary>
		public int WeightType
		{
			get
			{
				return quantifyWaste.WeightType;
			}

			set
			{
				if (quantifyWaste.WeightType != value)
				{
					quantifyWaste.WeightType = value;
					OnPropertyChanged("WeightType");
					calculateQtyToTransact();
				}
			}
		}

		public HZP_Scales SelectedScale { get; set; }

		/// <summary>
		/// The quantity the unit is set to, in UOM: a percentage as entered; an estimate as that
		/// percentage of the unit's maximum capacity; a weight less the tare when the tare is
		/// included; otherwise the weight as entered.
		/// </summary>
		void calculateQtyToTransact()
		{
			double qty = quantifyWaste.Qty;

			if (UOM == null || UOM.HZ_UOM.ToUpper().Trim() == Globals.PercentageUom.ToUpper().Trim())
			{
				quantifyWaste.QtyToTransact = qty;
				return;
			}

			if (quantifyWaste.WeightType == 1)
			{
				decimal? maxQty = null;
				string maxQtyUOM = null;
				if (UnitOrUnitTypeHasMaxCapacity(ref maxQty, ref maxQtyUOM))
					quantifyWaste.QtyToTransact = (double)(ConvertUom(maxQtyUOM, UOM.HZ_UOM, maxQty.Value) * (decimal)qty / 100);
				else
					quantifyWaste.QtyToTransact = 0;
				return;
			}

			if (IncTare)
			{
				decimal? tareQty = null;
				string tareUOM = null;
				if (UnitOrUnitTypeHasTareWeight(ref tareQty, ref tareUOM) && tareQty != null)
				{
					quantifyWaste.QtyToTransact = qty - (double)ConvertUom(tareUOM, UOM.HZ_UOM, tareQty.Value);
					return;
				}
			}

			quantifyWaste.QtyToTransact = qty;
		}

		/// <summary>
		/// The unit's own tare when it has both a tare and a tare UOM, otherwise its type's tare when
		/// the type has a tare UOM. Returns false, leaving the arguments alone, when neither has one.
		/// </summary>
		public bool UnitOrUnitTypeHasTareWeight(ref decimal? TareQty, ref string TareUOM)
		{
			if (StorageUnitObject == null)
				return false;

			if (StorageUnitObject.HZ_Tare != null && !string.IsNullOrWhiteSpace(StorageUnitObject.HZ_TareUOM))
			{
				TareQty = StorageUnitObject.HZ_Tare;
				TareUOM = StorageUnitObject.HZ_TareUOM;
				return true;
			}

			if (quantifyWaste.unitTypeObject != null && !string.IsNullOrWhiteSpace(quantifyWaste.unitTypeObject.HZ_TareUOM))
			{
				TareQty = quantifyWaste.unitTypeObject.HZ_Tare;
				TareUOM = quantifyWaste.unitTypeObject.HZ_TareUOM;
				return true;
			}

			return false;
		}

		/// <summary>
		/// The unit's own maximum quantity when set, otherwise its type's, in the tare UOM; a
		/// maximum of 0 or less is no capacity.
		/// </summary>
		bool UnitOrUnitTypeHasMaxCapacity(ref decimal? MaxQty, ref string MaxQtyUOM)
		{
			if (StorageUnitObject == null)
				return false;

			if (StorageUnitObject.HZ_MaxQty != null)
			{
				if (StorageUnitObject.HZ_MaxQty > 0 && !string.IsNullOrWhiteSpace(StorageUnitObject.HZ_TareUOM))
				{
					MaxQty = StorageUnitObject.HZ_MaxQty;
					MaxQtyUOM = StorageUnitObject.HZ_TareUOM;
					return true;
				}
				return false;
			}

			if (quantifyWaste.unitTypeObject != null && quantifyWaste.unitTypeObject.HZ_MaxQty > 0 && !string.IsNullOrWhiteSpace(quantifyWaste.unitTypeObject.HZ_TareUOM))
			{
				MaxQty = quantifyWaste.unitTypeObject.HZ_MaxQty;
				MaxQtyUOM = quantifyWaste.unitTypeObject.HZ_TareUOM;
				return true;
			}

			return false;
		}

		/// <summary>
		/// An estimate in percent of the maximum capacity needs the applet to allow it, a unit
		/// holding quantified waste only and a known maximum capacity.
		/// </summary>
		public bool AllowPercentageEstimateOfUnitsMaxCapacity()
		{
			if (!quantifyWaste.gbALLOWPERCENTESTIMATE)
				return false;

			if (StorageUnitObject == null || quantifyWaste.QuantifiedStatusOfWasteInUnit != eUnitWasteQuantifiedStatus.Quantified)
				return false;

			decimal? maxQty = null;
			string maxQtyUOM = null;
			return UnitOrUnitTypeHasMaxCapacity(ref maxQty, ref maxQtyUOM);
		}

		public string TareWeightText
		{
			get
			{
				decimal? tareQty = null;
				string tareUOM = null;
				if (UnitOrUnitTypeHasTareWeight(ref tareQty, ref tareUOM) == false)
					return Localize.GetString("No_Tare_Defined");
				else
					return string.Format(Localize.GetString("Weight_Includes_Tare_of_X", ""), tareQty + " " + tareUOM);
			}
		}

		/// <summary>
		/// When the two codes are equal the value is returned unchanged without calling cUOM.
		/// </summary>
		public decimal ConvertUom(string FromUom, string ToUom, decimal value)
		{
			decimal retVal = value;

			if (FromUom != ToUom)
			{
				cUOM.Convert(value, FromUom, ToUom, ref retVal);
			}

			return retVal;
		}

		/// <summary>
		/// Only enabled UOM types are searched, ignoring case and outer spaces.
		/// </summary>
		public async Task<bool> setUOMByString(string uom)
		{
			if (UOM_Types.Count <= 0)
			{
				UOM_Types.ReplaceRange(await getUOMTypes(false));
			}

			UOM = UOM_Types.Where(u => u.HZ_UOM.ToUpper().Trim() == uom.ToUpper().Trim()).FirstOrDefault();

			if (UOM == null)
				return false;
			else
				return true;
		}

		public async Task<bool> setScalesByString(string scales)
		{
			if (Scales.Count <= 0)
			{
				Scales.ReplaceRange(await StoreManager.ScaleStore.GetItemsAsync(false));
			}

			SelectedScale = Scales.Where(s => s.HZ_Scales.ToUpper().Trim() == scales.ToUpper().Trim()).FirstOrDefault();
			OnPropertyChanged("SelectedScale");

			if (SelectedScale == null)
				return false;
			else
				return true;
		}

		#endregion

		#region printing

		public HZP_Printers StorageUnitPrinter
		{
			get
			{
				return quantifyWaste.StorageUnitPrinter;
			}

			set
			{
				if (quantifyWaste.StorageUnitPrinter != value)
				{
					quantifyWaste.StorageUnitPrinter = value;
					OnPropertyChanged("StorageUnitPrinter");
				}
			}
		}

		public int NumberOfUnitLabels
		{
			get
			{
				return quantifyWaste.NumOfLabeles;
			}

			set
			{
				if (quantifyWaste.NumOfLabeles != value)
				{
					quantifyWaste.NumOfLabeles = value;
					OnPropertyChanged("NumberOfUnitLabels");
				}
			}
		}

		/// <summary>
		/// Loads the printers the first time, of the whole site with AllPrintersForSite and of the
		/// user's zone otherwise, and selects the one with this name.
		/// </summary>
		public async Task<bool> setPrinterByString(string printer)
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

		#endregion

		#region loading the lists

		ICommand loadAllCommand;

		/// <summary>
		/// Loads the UOM, scales and printer lists while they are empty.
		/// </summary>
		public ICommand LoadAllCommand => loadAllCommand ??
			(loadAllCommand = new Command<bool>(async (f) => await ExecuteLoadAllCommandAsync(f)));

		public async Task<bool> ExecuteLoadAllCommandAsync(bool force = false)
		{
			if (IsBusy)
				return false;

			try
			{
				IsBusy = true;

				if (UOM_Types.Count <= 0)
				{
					UOM_Types.ReplaceRange(await getUOMTypes(force));
				}
				if (Scales.Count <= 0)
				{
					Scales.ReplaceRange(await StoreManager.ScaleStore.GetItemsAsync(force));
				}
				if (Printers.Count <= 0)
				{
					Printers.ReplaceRange(await getPrinters(force));
				}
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

		async Task<IEnumerable<HZT_UOM_Types>> getUOMTypes(bool force)
		{
			var uomTypes = await StoreManager.UOMTypeStore.GetItemsAsync(force);
			// Only UOMs whose enabled flag is "Y" are kept.
			return uomTypes.Where(u => u.HZ_Enabled_YN?.ToUpper().Trim() == "Y").ToList();
		}

		async Task<IEnumerable<HZP_Printers>> getPrinters(bool force)
		{
			if (quantifyWaste.gbAllPrintersForSite)
				return await StoreManager.PrinterStore.GetItemsAsync(force);
			else
				return await StoreManager.PrinterStore.GetItemsByZoneAsync(force, Globals.user.HZ_Zone);
		}

		#endregion
	}
}
