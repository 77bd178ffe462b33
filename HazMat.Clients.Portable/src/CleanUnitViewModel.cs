using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using MvvmHelpers;
using Xamarin.Forms;
using HazMatDLL;

using HazMat.DataObjects;
using HazMat.DataObjects.HelperObjects;
using HazMat.Utils.Helpers;

namespace HazMat.Clients.Portable
{
	/// <summary>
	/// View model of the clean unit applet. Units are scanned one at a time into StorageUnits,
	/// shown grouped by their last waste, and the selected ones are cleaned through
	/// Clean_Units.CleanUnits.
	/// </summary>
	public class CleanUnitViewModel : ViewModelBase
	{
		/// <summary>
		/// The clean request; the page writes the GPS position into it before the clean.
		/// </summary>
		public MoveUnitObject cleanUnits;

		/// <summary>
		/// Set by PerformCleanUnits when some units failed to clean and others were cleaned, so
		/// the page still syncs what was written.
		/// </summary>
		public bool thereWasAnErrorButatLeastOneTransactionWasSuccessful = false;

		public ObservableRangeCollection<Storage_Xref_Waste> StorageUnits { get; } = new ObservableRangeCollection<Storage_Xref_Waste>();
		public ObservableRangeCollection<GroupedStorageUnitCollection<string, Storage_Xref_Waste>> StorageUnitsGrouped { get; set; } = new ObservableRangeCollection<GroupedStorageUnitCollection<string, Storage_Xref_Waste>>();
		public ObservableRangeCollection<GroupedStorageUnitCollection<string, Storage_Xref_Waste>> StorageUnitsGroupedCopy { get; set; } = new ObservableRangeCollection<GroupedStorageUnitCollection<string, Storage_Xref_Waste>>();

		public CleanUnitViewModel(INavigation navigation, List<HZP_MobileMenusAppletDetails> appParams)
			: base(navigation)
		{
			cleanUnits = new MoveUnitObject();
			cleanUnits.movedUnits = new List<Storage_Xref_Waste>();
		}

		/// <summary>
		/// The units the page selected for cleaning.
		/// </summary>
		public List<Storage_Xref_Waste> CleanUnits
		{
			get
			{
				return cleanUnits.movedUnits;
			}

			set
			{
				if (cleanUnits.movedUnits != value)
				{
					cleanUnits.movedUnits = value;
					OnPropertyChanged("CleanUnits");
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

		/// <summary>
		/// Cleans the units in CleanUnits for the signed-in user's site. Clean_Units returns one
		/// message per unit that failed, carrying the unit in ErrorTargetID, followed by a summary
		/// whose Type is 0 when every unit was cleaned.
		/// </summary>
		public async Task<List<Msg_Action>> PerformCleanUnits()
		{
			thereWasAnErrorButatLeastOneTransactionWasSuccessful = false;

			var msgs = await new Clean_Units().CleanUnits(cleanUnits, Globals.user);

			int failedUnits = msgs.Where(m => !string.IsNullOrEmpty(m.ErrorTargetID)).Select(m => m.ErrorTargetID).Distinct().Count();
			if (failedUnits > 0 && failedUnits < cleanUnits.movedUnits.Count)
			{
				thereWasAnErrorButatLeastOneTransactionWasSuccessful = true;
			}

			return msgs;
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
