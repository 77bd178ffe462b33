/*
 * View model for a screen that creates a new storage unit or re-uses an existing one. The
 * constructor copies the menu's parameters into the shared newUnit object, and the bindable
 * properties read and write its fields. The loaders fill the zone, unit type, unit of measure,
 * printer and waste code lists, each only while it is empty. PerformNewUnitOperation checks
 * newUnit, asks the user to confirm a re-use and then passes newUnit to Create_Or_Reuse_Unit;
 * PrintLabels and SyncCreated can follow. CreationZone must be set before
 * ExecuteLoadAllCommandAsync runs, and before setWasteCodeByString runs while AllWasteCodes is
 * empty, because both read CreationZone.HZ_Zone.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using MvvmHelpers;
using System.Threading.Tasks;
using Xamarin.Forms;
using HazMatDLL;
using System.Windows.Input;

using HazMat.DataStore.Abstractions;
using HazMat.DataStore.Azure;
using HazMat.DataObjects;
using HazMat.DataObjects.HelperObjects;
using static HazMat.DataObjects.HelperObjects.Enums;
using HazMat.Utils.Helpers;

using Plugin.Geolocator.Abstractions;
using Plugin.Geolocator;

namespace HazMat.Clients.Portable
{
	public class NewUnitViewModel : ViewModelBase
	{
		/// <summary>
		/// Scratch text for the message being built; each check overwrites it.
		/// </summary>
		private string msg = "";
		/// <summary>
		/// Result of the most recent cUnit call; each check in PerformNewUnitOperation overwrites
		/// it before reading it.
		/// </summary>
		private cRetval retval;
		/// <summary>
		/// The one state object behind almost every property of this view model; it is passed whole
		/// to CreateOrReuseUnit and read by PrintLabels.
		/// </summary>
		public NewUnitObject newUnit;

		public bool ContainerIDHasBeenValidated = false;

		/// <summary>
		/// The list bound for picking a waste code; it has a setter because the loaders swap in a
		/// new collection and then raise OnPropertyChanged("WasteCodes") so the view rebinds.
		/// </summary>
		public ObservableRangeCollection<HZP_Waste_Master> WasteCodes { get; set; } = new ObservableRangeCollection<HazMat.DataObjects.HZP_Waste_Master>();
		/// <summary>
		/// Every waste profile the user's site may use, sorted by code or by description;
		/// getDefaultWasteCodes joins against it, so it must be filled first.
		/// </summary>
		public ObservableRangeCollection<HZP_Waste_Master> AllWasteCodes { get; } = new ObservableRangeCollection<HazMat.DataObjects.HZP_Waste_Master>();
		public ObservableRangeCollection<HZP_Waste_Master> WasteCodesForZone { get; } = new ObservableRangeCollection<HazMat.DataObjects.HZP_Waste_Master>();
		/// <summary>
		/// The part of AllWasteCodes that is cross-referenced to the creation zone.
		/// </summary>
		public ObservableRangeCollection<HZP_Waste_Master> DefaultWasteCodes { get; } = new ObservableRangeCollection<HazMat.DataObjects.HZP_Waste_Master>();

		/// <summary>
		/// The lookup lists below are filled lazily: each loader fills one only while its Count is
		/// zero, so it loads once for the life of the view model.
		/// </summary>
		public ObservableRangeCollection<HZP_Zone> Zones { get; } = new ObservableRangeCollection<HZP_Zone>();
		public ObservableRangeCollection<HZP_Storage_Unit_Types> UnitTypes { get; } = new ObservableRangeCollection<HZP_Storage_Unit_Types>();
		public ObservableRangeCollection<HZT_UOM_Types> UOM_Types { get; } = new ObservableRangeCollection<HZT_UOM_Types>();
		public ObservableRangeCollection<HZP_Printers> Printers { get; } = new ObservableRangeCollection<HZP_Printers>();
		
		
		public NewUnitViewModel(INavigation navigation, List<HZP_MobileMenusAppletDetails> appParams)
			: base(navigation)
		{
			// newUnit must exist before SetParams runs, because SetParams writes into it.
			newUnit = new NewUnitObject();
			SetParams(appParams);
		}

		/// <summary>
		/// Returns the messages to show; a failed check returns at once with a single error entry.
		/// With IsFirstCall false every check is skipped and newUnit goes straight to
		/// CreateOrReuseUnit. Any exception comes back as one error message instead of being
		/// thrown.
		/// </summary>
		public async Task<List<Msg_Action>> PerformNewUnitOperation(bool IsFirstCall)
		{
			List<Msg_Action> ret = new List<Msg_Action>();

			try
			{
				if (IsFirstCall == true)
				{
					// A typed unit ID is needed only when the menu does not auto-create units; the
					// StorageUnit setter trims input, so "  " is stored as "" and fails this
					// check.
					if ((newUnit.gbUnitAutoCreateFlag == false))
						if ((StorageUnit == null) || (StorageUnit == ""))
						{
							ret.Add(new Msg_Action { Style = (int)AlertStyle.Error, Type = (int)MessageType.Client, Message = Localize.GetString("Storage_Unit_Required") });
							return ret;
						}
					// A non-null StorageUnitObject means an existing unit was found. The re-use
					// path checks that it is empty, then the kind of waste in it, then its
					// cleaning flags.
					if (StorageUnitObject != null)
					{
						retval = cUnit.IsEmpty((string)StorageUnitObject.HZ_Unit);
						if (retval.Type == eRetval.Error)
						{
							ret.Add(new Msg_Action() { Style = (int)AlertStyle.Error, Type = (int)MessageType.Client, Message = retval.Message });
							return ret;
						}

						// Starts as Error and is overwritten through the ref argument.
						eUnitWasteQuantifiedStatus enumUnitWasteQuantifiedStatus = eUnitWasteQuantifiedStatus.Error;
						retval = cUnit.Unit_WhatIsQuantifiedStatusOfWasteInUnit((string)StorageUnitObject.HZ_Unit, ref enumUnitWasteQuantifiedStatus);

						if (retval.Type == eRetval.Error)
						{
							ret.Add(new Msg_Action() { Style = (int)AlertStyle.Error, Type = (int)MessageType.Client, Message = retval.Message });
							return ret;
						}

						// A unit with no tracked item skips these checks. Mixed contents are
						// always refused. Quantified contents are refused when gbTreatAsQuantified
						// is false, and unquantified contents when it is true; a matching kind
						// passes.
						if (enumUnitWasteQuantifiedStatus != eUnitWasteQuantifiedStatus.ContainsNoTrackedItem)
						{
							if (enumUnitWasteQuantifiedStatus == eUnitWasteQuantifiedStatus.ContainsBothQuantifiedAndUnquantified)
							{
								msg = string.Format("The Unit ({0}) exists in the system already but cannot be re-used becacuse it contains both Quantified & Unquantified Waste.",
										(string)StorageUnitObject.HZ_Unit);

								ret.Add(new Msg_Action() { Style = (int)AlertStyle.Error, Type = (int)MessageType.Client, Message = msg });
								return ret;
							}
							if ((enumUnitWasteQuantifiedStatus == eUnitWasteQuantifiedStatus.Quantified) && (newUnit.gbTreatAsQuantified == false))
							{
								msg = string.Format("The Unit ({0}) exists in the system already but cannot be re-used becacuse it contains Quantified Waste whereas this Menu Option is creating Unquantified Waste.",
										(string)StorageUnitObject.HZ_Unit);

								ret.Add(new Msg_Action() { Style = (int)AlertStyle.Error, Type = (int)MessageType.Client, Message = msg });
								return ret;
							}
							if ((enumUnitWasteQuantifiedStatus == eUnitWasteQuantifiedStatus.UnQuantified) && (newUnit.gbTreatAsQuantified == true))
							{
								msg = string.Format("The Unit ({0}) exists in the system already but cannot be re-used becacuse it contains Unquantified Waste whereas this Menu Option is creating Quantified Waste.",
										(string)StorageUnitObject.HZ_Unit);

								ret.Add(new Msg_Action() { Style = (int)AlertStyle.Error, Type = (int)MessageType.Client, Message = msg });
								return ret;
							}
						}

						// Check Clean flag of Unit
						bool bCleaningNeeded = false;
						bool bClean = false;

						// The flags are "Y" strings; null or any other value counts as false.
						if (StorageUnitObject.HZ_CleaningNeeded != null && (string)StorageUnitObject.HZ_CleaningNeeded == "Y")
							bCleaningNeeded = true;
						if (StorageUnitObject.HZ_Clean != null && (string)StorageUnitObject.HZ_Clean == "Y")
							bClean = true;

						// Four outcomes. If cleaning is needed and the unit is clean, ask to
						// confirm. If it is needed and the unit is not clean, ask only when
						// gbPromptProceedIfDirty is set, otherwise refuse. If cleaning is not
						// needed, always ask, with wording for a clean or an unclean unit.
						if (bCleaningNeeded == true)
						{
							if (bClean == true)
							{
								msg = string.Format("You are re-using the Unit ({1}) which already exists in the system.{0}{0}The Unit is clean.{0}{0}{0}Do you want to proceed to re-use the Unit?",
									Environment.NewLine, (string)StorageUnitObject.HZ_Unit);

								// DisplayAlert waits for the answer; No ends the operation with an
								// abort message.
								bool bConfirmed = await Globals.App.MainPage.DisplayAlert("", msg, Localize.GetString("Yes"), Localize.GetString("No"));

								if (bConfirmed == false)
								{
									ret.Add(new Msg_Action { Style = (int)AlertStyle.Error, Type = (int)MessageType.Client, Message = "The operation has been aborted." });
									return ret;
								}
							}
							else
							{
								if (newUnit.gbPromptProceedIfDirty == true)
								{
									msg = string.Format("The Unit ({1}) is empty but the Unit requires cleaning and has not been cleaned.{0}{0}{0}Do you want to proceed to re-use & re-set the Unit?",
										Environment.NewLine, (string)StorageUnitObject.HZ_Unit);

									bool bConfirmed = await Globals.App.MainPage.DisplayAlert("", msg, Localize.GetString("Yes"), Localize.GetString("No"));

									if (bConfirmed == false)
									{
										ret.Add(new Msg_Action { Style = (int)AlertStyle.Error, Type = (int)MessageType.Client, Message = "The operation has been aborted." });
										return ret;
									}
								}
								else
								{
									msg = string.Format("The Unit ({1}) is empty but the Unit requires cleaning and has not been cleaned.{0}{0}{0}You cannot re-use this Unit at this time.",
										Environment.NewLine, (string)StorageUnitObject.HZ_Unit);

									ret.Add(new Msg_Action { Style = (int)AlertStyle.Error, Type = (int)MessageType.Client, Message = msg + Environment.NewLine + Environment.NewLine + "The operation has been aborted." });
									return ret;
								}
							}
						}
						else // cleaning not required
						{

							if (bClean == true)
							{
								msg = string.Format("You are re-using the Unit ({1}) which already exists in the system.{0}{0}The Unit is clean.{0}{0}{0}Do you want to proceed to re-use the Unit?",
									Environment.NewLine, (string)StorageUnitObject.HZ_Unit);
							}
							else
							{
								msg = string.Format("You are re-using & re-setting the Unit ({1}) which already exists in the system.{0}{0}The Unit is NOT clean.{0}This is NOT a Unit that requires cleaning.{0}{0}{0}Do you want to proceed to re-use & re-set the Unit?",
									Environment.NewLine, (string)StorageUnitObject.HZ_Unit);
							}

							bool bConfirmed = await Globals.App.MainPage.DisplayAlert("", msg, Localize.GetString("Yes"), Localize.GetString("No"));

							if (bConfirmed == false)
							{
								ret.Add(new Msg_Action { Style = (int)AlertStyle.Error, Type = (int)MessageType.Client, Message = "The operation has been aborted." });
								return ret;
							}
						}
					}

					// Only a brand-new unit needs a unit type; an existing unit already has one.
					if ((StorageUnitObject == null) && (newUnit.storageUnitType == null))
					{
						ret.Add(new Msg_Action { Style = (int)AlertStyle.Error, Type = (int)MessageType.Client, Message = Localize.GetString("Storage_Unit_Type_Required") });
						return ret;
					}
					// A waste profile is needed only when the menu labels a specific waste.
					if ((newUnit.gbLabelASpecificWaste == true) && (newUnit.wasteCode == null))
					{
						ret.Add(new Msg_Action { Style = (int)AlertStyle.Error, Type = (int)MessageType.Client, Message = Localize.GetString("Profile_ID_Required") });
						return ret;
					}
					if ((newUnit.UOM == null))
					{
						ret.Add(new Msg_Action { Style = (int)AlertStyle.Error, Type = (int)MessageType.Client, Message = Localize.GetString("Unit_of_Measure_Required") });
						return ret;
					}
					// GPS is best effort: it waits up to one second, and any failure leaves
					// newUnit.GPS unchanged without stopping the operation. It is stored as
					// "latitude,longitude".
					try
					{
						Position position = await Globals.location.GetPositionAsync(TimeSpan.FromMilliseconds(1000));
						newUnit.GPS = position.Latitude + "," + position.Longitude;
					}
					catch (Exception)
					{
					}
				}

				// else - we are on the step in the second call to this method - so we don't need to do validation
				ret = await new HazMatDLL.Create_Or_Reuse_Unit().CreateOrReuseUnit(newUnit, Globals.user);

			}
			catch (Exception ex)
			{
				// Catches failures from the prompts, the store calls and CreateOrReuseUnit alike.
				msg = "Exception witihn [NewUnitViewModel.PerformNewUnitOperation()]. Ex = " + ex.Message;
				ret.Add(new Msg_Action { Style = (int)AlertStyle.Error, Type = (int)MessageType.Client, Message = msg });
				return ret;
			}

			
			return ret;
		}

		/// <summary>
		/// Null printer selections and a null label format are passed as empty strings; label
		/// counts and the label flag come straight from newUnit.
		/// </summary>
		public async Task<Msg_Action> PrintLabels(string UnitId, string TrackingID)
		{
			PrintLablesForWaste PrintLabels = new PrintLablesForWaste();

			string StorageUnitPrinter = "";
			string TrackingidPrinter = "";
			string LabelFormatName = "";

			if (newUnit.StorageUnitPrinter != null)
				StorageUnitPrinter = newUnit.StorageUnitPrinter.HZ_Printer;

			if (newUnit.TrackingidPrinter != null)
				TrackingidPrinter = newUnit.TrackingidPrinter.HZ_Printer;

			if (newUnit.gsLabelFormatName != null)
				LabelFormatName = newUnit.gsLabelFormatName;

			return await PrintLabels.PrintLabels(UnitId, Globals.user.HZ_Site, StorageUnitPrinter, newUnit.gsIntOrExtLabelFlag, LabelFormatName, newUnit.NumberOfUnitLabels, TrackingidPrinter, newUnit.NumberOfTrackingIDLabels, TrackingID);
		}

		
		/// <summary>
		/// async void, so callers cannot await the sync or see its exceptions. Sync runs only when
		/// AutoSyncAfterTrans_YN is "Y". It then runs the four stores one after another, starting
		/// with the next-ID store.
		/// </summary>
		public async void SyncCreated()
		{
			IConnection connService = DependencyService.Get<IConnection>(DependencyFetchTarget.GlobalInstance);

			if (Globals.AutoSyncAfterTrans_YN == "Y")
			{
				// On any connection other than cellular it always syncs. On cellular it syncs only
				// when AllowSyncOnCellular_YN is "Y", so cellular with "N" skips the sync.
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
		/// The inverse of gbUnitAutoCreateFlag. It raises no change event, so it only reflects the
		/// flag that SetParams set in the constructor.
		/// </summary>
		public bool AutoGenStorageUnit
		{
			get { return !newUnit.gbUnitAutoCreateFlag; }
		}

		/// <summary>
		/// Like the wrappers below, it forwards to a newUnit field and raises PropertyChanged only
		/// when the value actually changes.
		/// </summary>
		public HZP_Printers StorageUnitPrinter
		{
			get
			{
				return newUnit.StorageUnitPrinter;
			}

			set
			{
				if (newUnit.StorageUnitPrinter != value)
				{
					newUnit.StorageUnitPrinter = value;
					OnPropertyChanged("StorageUnitPrinter");
				}
			}
		}

		public int NumberOfContainersToAutogen
		{
			get
			{
				return newUnit.NumberOfContainersToAutogen;
			}

			set
			{
				if (newUnit.NumberOfContainersToAutogen != value)
				{
					newUnit.NumberOfContainersToAutogen = value;
					OnPropertyChanged("NumberOfContainersToAutogen");
				}
			}
		}

		public int NumberOfUnitLabels
		{
			get
			{
				return newUnit.NumberOfUnitLabels;
			}

			set
			{
				if (newUnit.NumberOfUnitLabels != value)
				{
					newUnit.NumberOfUnitLabels = value;
					OnPropertyChanged("NumberOfUnitLabels");
				}
			}
		}

		/// <summary>
		/// Trims non-null input, but compares the untrimmed value to the stored one. For example,
		/// with "A1" stored, setting " A1 " still stores "A1" and raises the change event again.
		/// </summary>
		public string StorageUnit
		{
			get
			{
				return newUnit.storageUnit;
			}

			set
			{
				if (newUnit.storageUnit != value)
				{
					if (value == null)
						newUnit.storageUnit = value;
					else
						newUnit.storageUnit = value.Trim();
					OnPropertyChanged("StorageUnit");
				}
			}
		}

		public HZP_Waste_Master WasteCode
		{
			get
			{
				return newUnit.wasteCode;
			}

			set
			{
				if (newUnit.wasteCode != value)
				{
					newUnit.wasteCode = value;
					OnPropertyChanged("WasteCode");
				}
			}
		}

		/// <summary>
		/// Raises no change event and has no equality check. Setting null tells
		/// PerformNewUnitOperation that the unit is a new one.
		/// </summary>
		public HZP_Storage_Units StorageUnitObject
		{
			get
			{
				return newUnit.storageUnitObject;
			}

			set
			{
				newUnit.storageUnitObject = value;
			}
		}

		public HZP_Storage_Unit_Types StorageUnitType
		{
			get
			{
				return newUnit.storageUnitType;
			}

			set
			{
				if (newUnit.storageUnitType != value)
				{
					newUnit.storageUnitType = value;
					OnPropertyChanged("StorageUnitType");
				}
			}
		}

		/// <summary>
		/// The only bindable state kept on the view model itself instead of in newUnit.
		/// </summary>
		private bool _UOMEnabled = false;
		public bool UOMEnabled
		{
			get
			{
				return _UOMEnabled;
			}

			set
			{
				if (_UOMEnabled != value)
				{
					_UOMEnabled = value;
					OnPropertyChanged("UOMEnabled");
				}
			}
		}

		public HZP_Zone CreationZone
		{
			get
			{
				return newUnit.CreationZone;
			}

			set
			{
				if (newUnit.CreationZone != value)
				{
					newUnit.CreationZone = value;
					OnPropertyChanged("CreationZone");
				}
			}
		}

		public HZT_UOM_Types UOM
		{
			get
			{
				return newUnit.UOM;
			}

			set
			{
				if (newUnit.UOM != value)
				{
					newUnit.UOM = value;
					OnPropertyChanged("UOM");
				}
			}
		}

		/// <summary>
		/// Equal codes (a case-sensitive compare) return the value untouched; for example, ("KG",
		/// "KG", 5) gives 5. Otherwise retVal starts as value and cUOM.Convert writes its result
		/// through the ref.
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
		/// Parameter names must match exactly after trimming, and unknown names are ignored. A
		/// repeated name overwrites the earlier one. Boolean parameters are true only for exactly
		/// "YES", so "Yes" or "Y" give false, and flags not listed keep the NewUnitObject defaults.
		/// </summary>
		private void SetParams(List<HZP_MobileMenusAppletDetails> appParams)
		{
			string TypeBeingCheckedString = "";
			foreach (HZP_MobileMenusAppletDetails p in appParams)
			{
				TypeBeingCheckedString = p.HZ_ParamName.Trim();
				switch (TypeBeingCheckedString)
				{
					case ("DefaultSpecificWaste"):
						newUnit.gsDefaultSpecificWaste = p.HZ_ParamValue.Trim();
						break;
					case ("DefaultZone"):
						newUnit.gsDefaultZone = p.HZ_ParamValue.Trim();
						break;
					case ("IntOrExtLabelFlag"):
						newUnit.gsIntOrExtLabelFlag = p.HZ_ParamValue.Trim();
						break;
					case ("LabelASpecificWaste"):
						if (p.HZ_ParamValue.Trim() == "YES")
							newUnit.gbLabelASpecificWaste = true;
						else
							newUnit.gbLabelASpecificWaste = false;
						break;
					case ("LabelFormatName"):
						newUnit.gsLabelFormatName = p.HZ_ParamValue.Trim();
						break;
					case ("NoOfLabelsRequired"):
						// TryParse leaves 0 on failure. For example, "3" gives 3, while "abc" and
						// "40000" (too large for short) both give 0.
						short i = 0;
						short.TryParse(p.HZ_ParamValue.Trim(), out i);
						newUnit.giNoOfLabelsRequired = i;
						break;
					case ("PAIR"):
						if (p.HZ_ParamValue.Trim() == "YES")
							newUnit.gbPAIR = true;
						else
							newUnit.gbPAIR = false;
						break;
					case ("PrinterName"):
						newUnit.gsPrinterName = p.HZ_ParamValue.Trim();
						break;
					case ("UnitAutoCreateFlag"):
						if (p.HZ_ParamValue.Trim() == "YES")
							newUnit.gbUnitAutoCreateFlag = true;
						else
							newUnit.gbUnitAutoCreateFlag = false;
						break;
					case ("UnitType"):
						newUnit.gsUnitType = p.HZ_ParamValue.Trim();
						break;
					case ("OfferToReprint"):
						if (p.HZ_ParamValue.Trim() == "YES")
							newUnit.gbOfferToReprint = true;
						else
							newUnit.gbOfferToReprint = false;
						break;
					case ("AllowSelectZone"):
						if (p.HZ_ParamValue.Trim() == "YES")
							newUnit.gbAllowSelectZone = true;
						else
							newUnit.gbAllowSelectZone = false;
						break;
					case ("LimitToMixedWaste"):
						if (p.HZ_ParamValue.Trim() == "YES")
							newUnit.gbLimitToMixedWaste = true;
						else
							newUnit.gbLimitToMixedWaste = false;
						break;
					case ("AllPrintersForSite"):
						if (p.HZ_ParamValue.Trim() == "YES")
							newUnit.gbAllPrintersForSite = true;
						else
							newUnit.gbAllPrintersForSite = false;
						break;
					case ("ShowWasteCodeB4Desc"):
						if (p.HZ_ParamValue.Trim() == "YES")
							newUnit.gbShowWasteCodeB4Desc = true;
						else
							newUnit.gbShowWasteCodeB4Desc = false;
						break;
					case ("LimitToInHouseWaste"):
						if (p.HZ_ParamValue.Trim() == "YES")
							newUnit.gbLimitToInHouseWaste = true;
						else
							newUnit.gbLimitToInHouseWaste = false;
						break;
					case ("TreatAsQuantified"):
						if (p.HZ_ParamValue.Trim() == "YES")
							newUnit.gbTreatAsQuantified = true;
						else
							newUnit.gbTreatAsQuantified = false;
						break;
					case ("AllowResetExistingUnit"):
						if (p.HZ_ParamValue.Trim() == "YES")
							newUnit.gbAllowResetExistingUnit = true;
						else
							newUnit.gbAllowResetExistingUnit = false;
						break;
					case ("PromptProceedIfDirty"):
						if (p.HZ_ParamValue.Trim() == "YES")
							newUnit.gbPromptProceedIfDirty = true;
						else
							newUnit.gbPromptProceedIfDirty = false;
						break;
					case ("PromptNumberOfUnitsWhenAutoGen"):
						newUnit.PARAM_PromptNumberOfUnitsWhenAutoGen = (p.HZ_ParamValue.Trim() == "YES");
						break;
					default:
						break;
				}

			}
		}


		/// <summary>
		/// Uses AllWasteCodes as it stands, so if that list is not loaded yet, the default list
		/// comes back empty. With populateDropDown set, WasteCodes is replaced by a new collection
		/// holding the defaults. Always returns true.
		/// </summary>
		public async Task<bool> getDefaultWasteCodes(string zone, bool populateDropDown = false)
		{
			DefaultWasteCodes.ReplaceRange(await getDefaultWasteCodes(false, zone));

			if (populateDropDown)
			{
				WasteCodes = new ObservableRangeCollection<HZP_Waste_Master>();
				WasteCodes.ReplaceRange(DefaultWasteCodes);
				OnPropertyChanged("WasteCodes");
			}

			return true;
		}


		/// <summary>
		/// Loads the lists first while AllWasteCodes is empty, which needs CreationZone set. The
		/// match ignores case and surrounding spaces on both sides and takes the first hit; a miss
		/// sets WasteCode to null. It searches WasteCodes, which may hold only the defaults if the
		/// drop-down was switched.
		/// </summary>
		public async Task<bool> setWasteCodeByString(string wasteCode)
		{
			if (AllWasteCodes.Count == 0)
			{
				AllWasteCodes.ReplaceRange(await getWasteCodes(false));

				DefaultWasteCodes.ReplaceRange(await getDefaultWasteCodes(false, this.CreationZone.HZ_Zone));

				WasteCodes.ReplaceRange(AllWasteCodes);
			}
			this.WasteCode = WasteCodes.Where(wc => wc.HZ_Waste.ToUpper().Trim() == wasteCode.ToUpper().Trim()).FirstOrDefault();


			if (this.WasteCode == null)
				return false;
			else
				return true;
		}

		/// <summary>
		/// Same pattern as setWasteCodeByString: load the list if empty, then match ignoring case
		/// and spaces. Returns whether a type was found.
		/// </summary>
		public async Task<bool> setStorageUnitTypeByString(string storageUnitType)
		{
			if (UnitTypes.Count == 0)
			{
				UnitTypes.ReplaceRange(await getUnitTypes(false));
			}
			StorageUnitType = UnitTypes.Where(wc => wc.HZ_UnitType.ToUpper().Trim() == storageUnitType.ToUpper().Trim()).FirstOrDefault();

			if (StorageUnitType == null)
				return false;
			else
				return true;
		}

		/// <summary>
		/// This match ignores case but not spaces, unlike the others: "KG " will not match "KG".
		/// </summary>
		public async Task<bool> setUomTypeByString(string uom)
		{
			if (UOM_Types.Count == 0)
			{
				UOM_Types.ReplaceRange(await getUMOTypes(false));
			}
			UOM = UOM_Types.Where(u => u.HZ_UOM.ToUpper() == uom.ToUpper()).FirstOrDefault();

			if (UOM == null)
				return false;
			else
				return true;
		}

		/// <summary>
		/// A store lookup sets StorageUnitObject to the first match or null. The StorageUnit text
		/// changes only on a match, so a miss keeps the old text but clears the object, and the
		/// unit is then treated as new.
		/// </summary>
		public async Task<bool> setStorageUnitByString(string storageUnit)
		{
			var x = await StoreManager.StorageUnitStore.GetStorageUnitsByUnit(false, storageUnit);
			this.StorageUnitObject = x.FirstOrDefault();

			if (this.StorageUnitObject == null)
				return false;
			else
			{
				this.StorageUnit = storageUnit;
				return true;
			}
		}


		public async Task<bool> setCreateZoneByString(string zone)
		{
			if (Zones.Count <= 0)
			{
				Zones.ReplaceRange(await StoreManager.ZoneStore.GetItemsAsync(false));
			}


			// The stored zone is trimmed but the input is only upper-cased, so input with spaces
			// around it finds nothing.
			this.CreationZone = Zones.Where(z => z.HZ_Zone.ToUpper().Trim() == zone.ToUpper()).FirstOrDefault();

			if (this.CreationZone == null)
				return false;
			else
				return true;
		}

		public async Task<bool> setStorageUnitPrinterByString(string printer)
		{
			// The list holds every site printer or only the user's zone's printers, depending on
			// gbAllPrintersForSite, and is filled only while empty.
			if (Printers.Count <= 0)
			{
				if (newUnit.gbAllPrintersForSite)
					Printers.ReplaceRange(await StoreManager.PrinterStore.GetItemsAsync(false));
				else
					Printers.ReplaceRange(await StoreManager.PrinterStore.GetItemsByZoneAsync(false, Globals.user.HZ_Zone));
			}


			this.StorageUnitPrinter = Printers.Where(u => u.HZ_Printer.ToUpper().Trim() == printer.ToUpper()).FirstOrDefault();

			if (this.StorageUnitPrinter == null)
				return false;
			else
				return true;
		}


		public async Task<HZP_Zone_Types> getZoneTypeByString(string zoneType)
		{
			return await StoreManager.ZoneTypesStore.GetZoneTypeByName(zoneType);
		}

		public async Task<HZT_UOM_Types> getUomTypeByString(string UOM)
		{
			var x = await StoreManager.UOMTypeStore.GetItem(UOM);
			return x;
		}




		/// <summary>
		/// Created on first use and then reused. It calls ExecuteLoadAllCommandAsync(true), but
		/// that method sets force back to false.
		/// </summary>
		public ICommand ForceRefreshCommand => forceRefreshCommand ??
			(forceRefreshCommand = new Command(async () => await ExecuteForceRefreshCommandAsync()));
		ICommand forceRefreshCommand;

		async Task ExecuteForceRefreshCommandAsync()
		{
			await ExecuteLoadAllCommandAsync(true);
		}

		async Task<IEnumerable<HZP_Waste_Master>> getWasteCodes(bool force)
		{
			// The explicit cast needs the store to return a List; any other type throws
			// InvalidCastException, which the caller's catch swallows. Results are sorted by waste
			// code when gbShowWasteCodeB4Desc is set, otherwise by description.
			List<HZP_Waste_Master> wcList = (List<HZP_Waste_Master>)await StoreManager.WasteMasterStore.GetWasteProfilesForUserSiteOrNotSiteSpecific(force, newUnit.gbLimitToInHouseWaste, newUnit.gbLimitToMixedWaste);

			if (newUnit.gbShowWasteCodeB4Desc)
				wcList = wcList.OrderBy(w => w.HZ_Waste).ToList();
			else
				wcList = wcList.OrderBy(w => w.HZ_Description).ToList();

			return wcList;
		}

		async Task<IEnumerable<HZP_Waste_Master>> getDefaultWasteCodes(bool force, string zone)
		{
		   
			List<HZP_XRef_Zone_Waste> cx = (List<HZP_XRef_Zone_Waste>)await StoreManager.XRef_Zone_WasteStore.GetItemsForZoneAsync(force, zone);

			// An inner join: a waste code with two rows for the zone appears twice, and a row with
			// no match in AllWasteCodes is dropped.
			var wasteJoin = from waste in AllWasteCodes join wasteXRef in cx on waste.HZ_Waste equals wasteXRef.HZ_Waste select waste;

			// Only a non-empty result is sorted and copied to a List; an empty result is returned
			// as the lazy query, which ReplaceRange enumerates.
			if (wasteJoin != null && wasteJoin.Count() > 0)
			{
				if (newUnit.gbShowWasteCodeB4Desc)
					wasteJoin = wasteJoin.OrderBy(w => w.HZ_Waste).ToList();
				else
					wasteJoin = wasteJoin.OrderBy(w => w.HZ_Description).ToList();
			}

			return wasteJoin;
		}

		/// <summary>
		/// These helpers ignore force and always pass false. The as cast gives null if the store
		/// result is not a List.
		/// </summary>
		async Task<IEnumerable<HZP_Storage_Unit_Types>> getUnitTypes(bool force)
		{
			return await StoreManager.StorageUnitTypeStore.GetItemsAsync(false) as List<HZP_Storage_Unit_Types>;
		}

		async Task<IEnumerable<HZP_Zone>> getZones(bool force)
		{
			return await StoreManager.ZoneStore.GetItemsAsync(false) as List<HZP_Zone>;
		}

		async Task<IEnumerable<HZT_LabSmall_Containers>> getContainerTypes(bool force)
		{
			return await StoreManager.LabSmallContainersStore.GetItemsAsync(false) as List<HZT_LabSmall_Containers>;
		}

		async Task<IEnumerable<HZT_UOM_Types>> getUMOTypes(bool force)
		{
			var uomTypes = await StoreManager.UOMTypeStore.GetItemsAsync(false) as List<HZT_UOM_Types>;
			// Keeps only enabled types; ?. turns a null flag into null, which never equals "Y".
			var x = uomTypes.Where(u => u.HZ_Enabled_YN?.ToUpper().Trim() == "Y");
			return x;
		}

		async Task<IEnumerable<HZP_Printers>> getPrinters(bool force)
		{
			return await StoreManager.PrinterStore.GetItemsAsync(false) as List<HZP_Printers>;
		}

		async Task<IEnumerable<HZP_Projects>> getProjects(bool force)
		{
			return await StoreManager.ProjectStore.GetItemsAsync(false) as List<HZP_Projects>;
		}

		async Task<IEnumerable<HZP_Scales>> getScales(bool force)
		{
			return await StoreManager.ScaleStore.GetItemsAsync(false) as List<HZP_Scales>;
		}



		public ICommand LoadWasteCodesCommand => loadWasteCodesCommand ??
			(loadWasteCodesCommand = new Command<int>((f) => ExecuteLoadWasteCodesCommand(f)));
		ICommand loadWasteCodesCommand;


		/// <summary>
		/// Type Default shows the full list and type Synced shows the zone defaults, each copied
		/// into a new collection. Any other type only raises the change event. Returns false
		/// without doing anything while IsBusy is set.
		/// </summary>
		bool ExecuteLoadWasteCodesCommand(int type = 0)
		{
			if (IsBusy)
				return false;

			try
			{
				IsBusy = true;

				if (type == (int)(DataObjectTypes.Default))
				{
					if (WasteCodes != AllWasteCodes)
					{
						WasteCodes = new ObservableRangeCollection<HZP_Waste_Master>();
						WasteCodes.ReplaceRange(AllWasteCodes);
					}
				}
				else if (type == (int)(DataObjectTypes.Synced))
				{
					if (WasteCodes != DefaultWasteCodes)
					{
						WasteCodes = new ObservableRangeCollection<HZP_Waste_Master>();
						WasteCodes.ReplaceRange(DefaultWasteCodes);
					}
				}
				OnPropertyChanged("WasteCodes");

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


		public ICommand LoadAllCommand => loadAllCommand ??
			(loadAllCommand = new Command<bool>(async (f) => await ExecuteLoadAllCommandAsync(f)));
		ICommand loadAllCommand;

		public async Task<bool> ExecuteLoadAllCommandAsync(bool force = false)
		{
			if (IsBusy)
				return false;
			// Whatever the caller passes, every loader below gets false.
			force = false; // Override the force flag

			try
			{
				IsBusy = true;

				// AllWasteCodes must be filled before the defaults, because getDefaultWasteCodes
				// joins against it. A null CreationZone throws on the next line and is caught
				// below.
				AllWasteCodes.ReplaceRange(await getWasteCodes(force));
				DefaultWasteCodes.ReplaceRange(await getDefaultWasteCodes(force, this.CreationZone.HZ_Zone));

				// The picker list and the other lookups are filled only while empty, so a second
				// run refreshes only AllWasteCodes and DefaultWasteCodes.
				if (WasteCodes.Count <= 0)
				{
					WasteCodes.ReplaceRange(AllWasteCodes);
				}

				if (UnitTypes.Count <= 0)
				{
					UnitTypes.ReplaceRange(await getUnitTypes(force));
				}
				if (UOM_Types.Count <= 0)
				{
					UOM_Types.ReplaceRange(await getUMOTypes(force));
				}

				if (newUnit.gbAllPrintersForSite)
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

				// Preselects the zone's own waste code. AllWasteCodes is already loaded at this
				// point, so setWasteCodeByString does not load it again.
				if (this.CreationZone.HZ_Waste != null)
				{
					await setWasteCodeByString(this.CreationZone.HZ_Waste);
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

	}
}
