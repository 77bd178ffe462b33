/*
 * Gives the app one access point for its offline data: an Azure Mobile Apps client, a local SQLite
 * sync store and one store object per table, each resolved lazily. InitializeAsync must run first.
 * It builds the client against the user's sync address, defines the entity tables on a SQLite file
 * named per installation, hands that store to the client's sync context and then adds SQLite
 * indexes. SyncAllAsync and LogoutAsync call InitializeAsync themselves while IsInitialized is
 * false, and then work through the store properties. DropEverythingAsync uses the same properties
 * to drop local tables. Initialization writes the static MobileService client, and logout uses it.
 */
using System;
using System.Net.Http;
using System.Threading.Tasks;

using Xamarin.Forms;
using HazMat.DataStore.Abstractions;
using HazMat.DataObjects;
using Microsoft.WindowsAzure.MobileServices;
using Microsoft.WindowsAzure.MobileServices.SQLiteStore;
using Microsoft.WindowsAzure.MobileServices.Sync;
using HazMat.Utils.Helpers;
using HazMatDLL;
using Plugin.Connectivity;
using Plugin.DeviceInfo;
using SQLite;

namespace HazMat.DataStore.Azure
{
	/// <summary>
	/// Implements IStoreManager by holding one store per table and coordinating the start-up, sync,
	/// drop and logout steps across them. The store objects do the per-table work; this class only
	/// decides the order they run in and turns failures into a boolean.
	/// </summary>
	public class StoreManager : IStoreManager
	{
		/// <summary>
		/// Backing fields for the lazily resolved store properties further down. Each stays null
		/// until its property is first read.
		/// </summary>
		IWasteMasterStore wasteMasterStore;
        IStorageUnitStore storageUnitStore;
		IStorageUnitTypeStore storageUnitTypeStore;
		IZoneStore zoneStore;
		IUN_ImagesStore un_ImagesStore;
		IUN_Hazard_ClassesStore un_Hazard_ClassesStore;
		ITrackingidStore trackingid;
		ILabSmallContainersStore labSmallContainersStore;
		IPrinterStore printerStore;
		IProjectStore projectStore;
		IScaleStore scaleStore;
		IUOMTypeStore uOMTypeStore;
		IMobileMenusAppletDetailsStore mobileMenusAppletDetailsStore;
		IMobileMenusAppletHeaderStore mobileMenusAppletHeaderStore;
		IMobileMenusHeaderStore mobileMenusHeaderStore;
		IMobileMenusSubMenuDetailsStore mobileMenusSubMenuDetailsStore;
		IXRef_Zone_WasteStore xRef_Zone_WasteStore;
		ISystemHistoryStore systemHistoryStore;
		IHZP_HAZ_Restricted_Locn_HazClass_XRefStore hZP_HAZ_Restricted_Locn_HazClass_XRefStore;
		ISysParamsStore sysParamStore;
		IUOMStore uOMStore;
		IZoneTypeStore zoneTypesStore;
		IHZP_XRef_Waste_UNNumbersStore hZP_XRef_Waste_UNNumbersStore;
		IClient_NextIDsStore client_NextIDsStore;
		ISiteStore siteStore;
		IHZP_Business_CardsStore business_CardsStore;
		IHZP_LabelFormatDesignStore labelFormatDesignStore;
		IHZP_XRef_TrackingID_HCodesStore xRef_TrackingID_HCodesStore;
		IHZP_XRef_Waste_HCodesStore xRef_Waste_HCodesStore;
		IHZP_Waste_CategoryStore waste_CategoryStore;
		IHZP_Storage_Unit_Waste_Category_XRefStore storage_Unit_Waste_Category_XRefStore;
		IDeletedRowsStore deletedRowsStore;
		IHZP_Batch_InfoStore batch_InfoStore;
		IHZP_InstParamsStore instParamsStore;
		IHZP_Waste_Master_Comah_XRefStore waste_Master_Comah_XRefStore;
		IHZP_TrackingID_Comah_XRefStore trackingID_Comah_XRefStore;
		IHZP_Storage_Units_Comah_XRefStore storage_Units_Comah_XRefStore;
		IHZP_Storage_Unit_StatusStore storage_Unit_StatusStore;
		IHZP_Compatibility_MembersStore compatibility_MembersStore;
		IHZP_DepartmentStore departmentStore;
		IHZT_DangerousGoodsListStore dangerousGoodsListStore;
		IHZP_ShippingIDsStore shippingIDsStore;
		IHZT_System_Activity_CodesStore system_Activity_CodesStore;
		IHZT_System_Activity_TypesStore system_Activity_TypesStore;
		IHZP_Disposal_Route_HeaderStore disposal_Route_HeaderStore;
		IHZP_SELRIZA_Inspection_ChecksStore inspection_ChecksStore;
		IHZP_SELRIZA_Inspection_ResultsStore inspection_ResultsStore;
		IHZP_SELRIZA_Inspection_Results_HeaderStore inspection_Results_HeaderStore;
		IHZP_OnSite_DispositionStore onSite_DispositionStore;
		ITrackingIDHistoryStore trackingIDHistoryStore;
		IStorageUnitHistoryStore storageUnitHistoryStore;
		ITrackingID_ExtensionStore trackingID_ExtensionStore;
		INuclide_ListStore nuclide_ListStore;
		IHZP_Received_UnitsStore received_UnitsStore;
		IHZP_Received_Unit_MasterStore received_Unit_MasterStore;
		IHZP_Received_Unit_ReasonsStore received_Unit_ReasonsStore;
		IHZP_CycleCountHeaderStore cycleCountHeaderStore;
		IHZP_CycleCountDetailStore cycleCountDetailStore;
		IHZP_Storage_Unit_PendingStore storageUnitPendingStore;
		IHZP_Storage_Unit_RejectedStore storageUnitRejectedStore;
		IHZP_XRef_Unit_Types_WeightStore xref_Unit_Types_WeightStore;
		IHZT_USEPA_Waste_CodesStore usepaWasteCodesStore;
		IHZP_USEPA_Waste_ArrayStore usepaWasteArrayStore;
		IHZP_Disposal_Route_DetailStore disposal_Route_DetailStore;
		IHZP_PrintQueueStore printQueueStore;
		IHZP_CampaignsStore campaignsStore;
		IContainersCombinedStore containersCombinedStore;

		/// <summary>
		/// Static, so every StoreManager instance shares one client. Each InitializeAsync call that
		/// gets past the IsInitialized check replaces it, and LogoutAsync calls through whichever
		/// client was assigned last.
		/// </summary>
		public static MobileServiceClient MobileService { get; set; }

		/// <summary>
		/// Syncs the stores one at a time in the fixed order below and returns true only if every
		/// call in the chain reports success. Callers get false rather than an exception on any
		/// failure.
		/// </summary>
		public async Task<bool> SyncAllAsync(bool syncUserSpecific)
		{

			// Makes sure the sync context and indexes exist before any store syncs.
			// InitializeAsync swallows its own errors, so the syncs below still run even if that
			// attempt failed.
			if (!IsInitialized)
				await InitializeAsync();

			try
			{
				// Each store must succeed before the next one starts. For example, if
				// SiteStore.SyncAsync returns false, the stores listed after it are not synced in
				// this pass and the method returns false. The stores listed before it keep
				// whatever their own sync already did. Changing the order changes which tables are
				// up to date after a partial failure.
				if (!await Batch_InfoStore.SyncAsync()) { return false; }
				if (!await Business_CardsStore.SyncAsync()) { return false; }
				if (!await Client_NextIDsStore.SyncAsync()) { return false; }
				if (!await HZP_HAZ_Restricted_Locn_HazClass_XRefStore.SyncAsync()) { return false; }
				if (!await InstParamsStore.SyncAsync()) { return false; }
				if (!await LabelFormatDesignStore.SyncAsync()) { return false; }
				if (!await MobileMenusAppletDetailsStore.SyncAsync()) { return false; }
				if (!await MobileMenusAppletHeaderStore.SyncAsync()) { return false; }
				if (!await MobileMenusHeaderStore.SyncAsync()) { return false; }
				if (!await MobileMenusSubMenuDetailsStore.SyncAsync()) { return false; }
				if (!await PrinterStore.SyncAsync()) { return false; }
				if (!await ProjectStore.SyncAsync()) { return false; }
				if (!await ScaleStore.SyncAsync()) { return false; }
				if (!await SiteStore.SyncAsync()) { return false; }
				if (!await Storage_Unit_StatusStore.SyncAsync()) { return false; }
				if (!await StorageUnitTypeStore.SyncAsync()) { return false; }
				if (!await Storage_Unit_Waste_Category_XRefStore.SyncAsync()) { return false; }
				if (!await StorageUnitStore.SyncAsync()) { return false; }
				if (!await SystemHistoryStore.SyncAsync()) { return false; }
				if (!await TrackingidStore.SyncAsync()) { return false; }
				if (!await UN_Hazard_ClassesStore.SyncAsync()) { return false; }
				if (!await Waste_CategoryStore.SyncAsync()) { return false; }
				if (!await WasteMasterStore.SyncAsync()) { return false; }
				if (!await HZP_XRef_Waste_UNNumbersStore.SyncAsync()) { return false; }
				if (!await XRef_Zone_WasteStore.SyncAsync()) { return false; }
				if (!await ZoneStore.SyncAsync()) { return false; }
				if (!await ZoneTypesStore.SyncAsync()) { return false; }
				if (!await LabSmallContainersStore.SyncAsync()) { return false; }
				if (!await SysParamStore.SyncAsync()) { return false; }
				if (!await UN_ImagesStore.SyncAsync()) { return false; }
				if (!await UOMStore.SyncAsync()) { return false; }
				if (!await UOMTypeStore.SyncAsync()) { return false; }
				if (!await Compatibility_MembersStore.SyncAsync()) { return false; }
				if (!await DepartmentStore.SyncAsync()) { return false; }
				if (!await DangerousGoodsListStore.SyncAsync()) { return false; }
				if (!await ShippingIDsStore.SyncAsync()) { return false; }
				if (!await System_Activity_CodesStore.SyncAsync()) { return false; }
				if (!await System_Activity_TypesStore.SyncAsync()) { return false; }
				if (!await Disposal_Route_HeaderStore.SyncAsync()) { return false; }
				if (!await Inspection_ChecksStore.SyncAsync()) { return false; }
				if (!await Inspection_ResultsStore.SyncAsync()) { return false; }
				if (!await Inspection_Results_HeaderStore.SyncAsync()) { return false; }
				if (!await OnSite_DispositionStore.SyncAsync()) { return false; }
				if (!await StorageUnitHistoryStore.SyncAsync()) { return false; }
				if (!await TrackingIDHistoryStore.SyncAsync()) { return false; }
				if (!await TrackingID_ExtensionStore.SyncAsync()) { return false; }
				if (!await Nuclide_ListStore.SyncAsync()) { return false; }
				if (!await Received_UnitsStore.SyncAsync()) { return false; }
				if (!await Received_Unit_MasterStore.SyncAsync()) { return false; }
				if (!await Received_Unit_ReasonsStore.SyncAsync()) { return false; }
				if (!await CycleCountHeaderStore.SyncAsync()) { return false; }
				if (!await CycleCountDetailStore.SyncAsync()) { return false; }
				if (!await StorageUnitPendingStore.SyncAsync()) { return false; }
				if (!await StorageUnitRejectedStore.SyncAsync()) { return false; }
				if (!await XRef_Unit_Types_WeightStore.SyncAsync()) { return false; }
				if (!await USEPAWasteCodesStore.SyncAsync()) { return false; }
				if (!await USEPAWasteArrayStore.SyncAsync()) { return false; }
				if (!await Disposal_Route_DetailStore.SyncAsync()) { return false; }
				if (!await PrintQueueStore.SyncAsync()) { return false; }
				if (!await CampaignsStore.SyncAsync()) { return false; }
				if (!await ContainersCombinedStore.SyncAsync()) { return false; }
				// DeletedRowsStore is synced after every other store in this chain.
				if (!await DeletedRowsStore.SyncAsync()) { return false; }
			}
			catch (Exception)
			{
				// Any exception from a store's sync ends the pass the same way a false result
				// does. The exception itself is discarded, so the stores synced before it keep
				// their results.
				return false;
			}
			// Reached only when every SyncAsync call above returned true.
			return true;
		}

		/// <summary>
		/// Runs synchronously despite its name and returns nothing. It calls DropTable on each
		/// store in turn, and reading each property resolves that store through DependencyService
		/// if it has not been used yet. There is no try/catch, so an exception from one store stops
		/// the remaining drops and reaches the caller. IsInitialized is not changed here.
		/// </summary>
		public void DropEverythingAsync()
		{
			// The drop order mirrors the sync order above and also drops the cross-reference
			// stores that the sync chain does not call.
			Batch_InfoStore.DropTable();
			Business_CardsStore.DropTable();
			Client_NextIDsStore.DropTable();
			HZP_HAZ_Restricted_Locn_HazClass_XRefStore.DropTable();
			InstParamsStore.DropTable();
			LabelFormatDesignStore.DropTable();
			MobileMenusAppletDetailsStore.DropTable();
			MobileMenusAppletHeaderStore.DropTable();
			MobileMenusHeaderStore.DropTable();
			MobileMenusSubMenuDetailsStore.DropTable();
			PrinterStore.DropTable();
			ProjectStore.DropTable();
			ScaleStore.DropTable();
			SiteStore.DropTable();
			Storage_Unit_StatusStore.DropTable();
			StorageUnitTypeStore.DropTable();
			Storage_Unit_Waste_Category_XRefStore.DropTable();
			StorageUnitStore.DropTable();
			Storage_Units_Comah_XRefStore.DropTable();
			SystemHistoryStore.DropTable();
			TrackingidStore.DropTable();
			TrackingID_Comah_XRefStore.DropTable();
			UN_Hazard_ClassesStore.DropTable();
			Waste_CategoryStore.DropTable();
			WasteMasterStore.DropTable();
			Waste_Master_Comah_XRefStore.DropTable();
			XRef_TrackingID_HCodesStore.DropTable();
			XRef_Waste_HCodesStore.DropTable();
			HZP_XRef_Waste_UNNumbersStore.DropTable();
			XRef_Zone_WasteStore.DropTable();
			ZoneStore.DropTable();
			ZoneTypesStore.DropTable();
			LabSmallContainersStore.DropTable();
			SysParamStore.DropTable();
			UN_ImagesStore.DropTable();
			UOMStore.DropTable();
			UOMTypeStore.DropTable();
			Compatibility_MembersStore.DropTable();
			DepartmentStore.DropTable();
			DangerousGoodsListStore.DropTable();
			ShippingIDsStore.DropTable();
			System_Activity_CodesStore.DropTable();
			System_Activity_TypesStore.DropTable();
			Disposal_Route_HeaderStore.DropTable();
			Inspection_ChecksStore.DropTable();
			Inspection_ResultsStore.DropTable();
			Inspection_Results_HeaderStore.DropTable();
			OnSite_DispositionStore.DropTable();
			StorageUnitHistoryStore.DropTable();
			TrackingIDHistoryStore.DropTable();
			TrackingID_ExtensionStore.DropTable();
			Nuclide_ListStore.DropTable();
			DeletedRowsStore.DropTable();
			Received_UnitsStore.DropTable();
			Received_Unit_MasterStore.DropTable();
			Received_Unit_ReasonsStore.DropTable();
			CycleCountHeaderStore.DropTable();
			CycleCountDetailStore.DropTable();
			StorageUnitPendingStore.DropTable();
			StorageUnitRejectedStore.DropTable();
			XRef_Unit_Types_WeightStore.DropTable();
			USEPAWasteCodesStore.DropTable();
			USEPAWasteArrayStore.DropTable();
			Disposal_Route_DetailStore.DropTable();
			PrintQueueStore.DropTable();
			CampaignsStore.DropTable();
			ContainersCombinedStore.DropTable();
		}

		/// <summary>
		/// This is true once InitializeAsync has entered its locked section, and is set back to
		/// false if initialization then fails.
		/// </summary>
		public bool IsInitialized { get; set; }

		/// <summary>
		/// Sets up the client, the local sync store and the indexes once per StoreManager. A second
		/// call returns early once the flag below is set.
		/// </summary>
		public async Task InitializeAsync()
		{
			// Any exception is swallowed here, including one from creating the client,
			// initializing the store or building the indexes. IsInitialized is set back to false
			// in that case, so a later call retries.
			try
			{
				// Declared outside the lock because it is created inside the lock but used
				// afterwards, in the await that cannot sit inside a lock block.
				MobileServiceSQLiteStore store;

				// Only one caller at a time can run the check-and-set plus the setup below. The
				// lock object is per instance, so it only orders calls made on the same
				// StoreManager.
				lock (locker)
				{
					// The flag is set before the work is done. A concurrent call therefore returns
					// at once, without waiting for the first caller's sync-context setup and index
					// building to finish.
					if (IsInitialized)
						return;
					IsInitialized = true;

					// One local database file per installation. For example, an installation code
					// of "42" gives "syncstore42.db", so data from different installations stays
					// in separate files.
					var sqlFilePath = "syncstore" + Globals.user.HZ_InstallationCode + ".db";

					// The client points at the user's sync address. The two handlers are passed as
					// a chain: CustomMessageHandler sees each request first, and
					// NativeMessageHandler, the last in the chain, sends it over the platform's
					// HTTP stack.
					MobileService = new MobileServiceClient(Globals.user.HZ_SyncAddress, new CustomMessageHandler(), new ModernHttpClient.NativeMessageHandler());
					// Creating the store object does not open or populate the file yet. That
					// happens when the sync context is initialized with it further down.
					store = new MobileServiceSQLiteStore(sqlFilePath);
					// Every entity type the stores sync must be defined here before the sync
					// context is initialized. A type missing from this list has no local table for
					// its store to use.
					store.DefineTable<HZP_Waste_Master>();
					store.DefineTable<HZP_Storage_Units>();
					store.DefineTable<HZP_Storage_Unit_Types>();
					store.DefineTable<HZP_Zone>();
					store.DefineTable<HZT_UN_Images>();
					store.DefineTable<HZP_UN_Hazard_Classes>();
					store.DefineTable<HZP_TrackingID>();
					store.DefineTable<HZT_LabSmall_Containers>();
					store.DefineTable<HZP_Printers>();
					store.DefineTable<HZP_Projects>();
					store.DefineTable<HZP_Scales>();
					store.DefineTable<HZT_UOM_Types>();
					store.DefineTable<HZP_MobileMenusAppletDetails>();
					store.DefineTable<HZP_MobileMenusAppletHeader>();
					store.DefineTable<HZP_MobileMenusHeader>();
					store.DefineTable<HZP_MobileMenusSubMenuDetails>();
					store.DefineTable<HZP_XRef_Zone_Waste>();
					store.DefineTable<HZP_System_History>();
					store.DefineTable<HZP_HAZ_Restricted_Locn_HazClass_XRef>();
					store.DefineTable<HZT_SysParams>();
					store.DefineTable<HZT_UOM>();
					store.DefineTable<HZP_Zone_Types>();
					store.DefineTable<HZP_XRef_Waste_UNNumbers>();
					store.DefineTable<HZP_Client_NextIDs>();
					store.DefineTable<HZP_Site>();
					store.DefineTable<HZP_Business_Cards>();
					store.DefineTable<HZP_LabelFormatDesign>();
					store.DefineTable<HZP_XRef_TrackingID_HCodes>();
					store.DefineTable<HZP_XRef_Waste_HCodes>();
					store.DefineTable<HZP_Waste_Category>();
					store.DefineTable<HZP_Storage_Unit_Waste_Category_XRef>();
					store.DefineTable<HZT_DeletedRows>();
					store.DefineTable<HZP_Batch_Info>();
					store.DefineTable<HZP_InstParams>();
					store.DefineTable<HZP_Storage_Units_Comah_XRef>();
					store.DefineTable<HZP_Waste_Master_Comah_XRef>();
					store.DefineTable<HZP_TrackingID_Comah_XRef>();
					store.DefineTable<HZP_Storage_Unit_Status>();
					store.DefineTable<HZP_Compatibility_Members>();
					store.DefineTable<HZP_Department>();
					store.DefineTable<HZT_DangerousGoodsList>();
					store.DefineTable<HZP_ShippingIDs>();
					store.DefineTable<HZT_System_Activity_Codes>();
					store.DefineTable<HZT_System_Activity_Types>();
					store.DefineTable<HZP_Disposal_Route_Header>();
					store.DefineTable<HZP_SELRIZA_Inspection_Results>();
					store.DefineTable<HZP_SELRIZA_Inspection_Checks>();
					store.DefineTable<HZP_SELRIZA_Inspection_Results_Header>();
					store.DefineTable<HZP_OnSite_Disposition>();
					store.DefineTable<HZP_Storage_Unit_History>();
					store.DefineTable<HZP_TrackingID_History>();
					store.DefineTable<HZP_TrackingID_Extension>();
					store.DefineTable<HZT_Nuclide_List>();
					store.DefineTable<HZP_Received_Units>();
					store.DefineTable<HZP_Received_Unit_Master>();
					store.DefineTable<HZP_Received_Unit_Reasons>();
					store.DefineTable<HZP_CycleCountHeader>();
					store.DefineTable<HZP_CycleCountDetail>();
					store.DefineTable<HZP_Storage_Unit_Pending>();
					store.DefineTable<HZP_Storage_Unit_Rejected>();
					store.DefineTable<HZP_XRef_Unit_Types_Weight>();
					store.DefineTable<HZT_USEPA_Waste_Codes>();
					store.DefineTable<HZP_USEPA_Waste_Array>();
					store.DefineTable<HZP_Disposal_Route_Detail>();
					store.DefineTable<HZP_PrintQueue>();
					store.DefineTable<HZP_Campaigns>();
					store.DefineTable<ContainersCombined>();
				}

				// Kept outside the lock because C# does not allow await inside a lock block. It
				// must follow all the DefineTable calls, because the store is initialized with the
				// tables defined at this point.
				await MobileService.SyncContext.InitializeAsync(store).ConfigureAwait(false);

				// The indexes are built only after the sync context is initialized, so their
				// tables already exist locally. Each builder opens its own SQLite connection
				// through ISQLite, not through the sync store.
				BuildWasteMasterIndexes();
				BuildTrackingIDIndexes();
				BuildStorageUnitIndexes();
				
			}
			catch (Exception)
			{
				IsInitialized = false;
			}
		}

		/// <summary>
		/// Each property resolves its store from the Xamarin.Forms DependencyService on first read
		/// and caches it in the backing field. If the resolution yields null, the field stays null
		/// and the next read tries again.
		/// </summary>
		public IWasteMasterStore WasteMasterStore => wasteMasterStore ?? (wasteMasterStore = DependencyService.Get<IWasteMasterStore>());
        public IStorageUnitStore StorageUnitStore => storageUnitStore ?? (storageUnitStore = DependencyService.Get<IStorageUnitStore>());
        public IStorageUnitTypeStore StorageUnitTypeStore => storageUnitTypeStore ?? (storageUnitTypeStore = DependencyService.Get<IStorageUnitTypeStore>());
		public IZoneStore ZoneStore => zoneStore ?? (zoneStore = DependencyService.Get<IZoneStore>());
		public IUN_ImagesStore UN_ImagesStore => un_ImagesStore ?? (un_ImagesStore = DependencyService.Get<IUN_ImagesStore>());
		public IUN_Hazard_ClassesStore UN_Hazard_ClassesStore => un_Hazard_ClassesStore ?? (un_Hazard_ClassesStore = DependencyService.Get<IUN_Hazard_ClassesStore>());
		public ITrackingidStore TrackingidStore => trackingid ?? (trackingid = DependencyService.Get<ITrackingidStore>());
		public ILabSmallContainersStore LabSmallContainersStore => labSmallContainersStore ?? (labSmallContainersStore = DependencyService.Get<ILabSmallContainersStore>());
		public IPrinterStore PrinterStore => printerStore ?? (printerStore = DependencyService.Get<IPrinterStore>());
		public IProjectStore ProjectStore => projectStore ?? (projectStore = DependencyService.Get<IProjectStore>());
		public IScaleStore ScaleStore => scaleStore ?? (scaleStore = DependencyService.Get<IScaleStore>());
		public IUOMTypeStore UOMTypeStore => uOMTypeStore ?? (uOMTypeStore = DependencyService.Get<IUOMTypeStore>());
		public IMobileMenusAppletDetailsStore MobileMenusAppletDetailsStore => mobileMenusAppletDetailsStore ?? (mobileMenusAppletDetailsStore = DependencyService.Get<IMobileMenusAppletDetailsStore>());
		public IMobileMenusAppletHeaderStore MobileMenusAppletHeaderStore => mobileMenusAppletHeaderStore ?? (mobileMenusAppletHeaderStore = DependencyService.Get<IMobileMenusAppletHeaderStore>());
		public IMobileMenusHeaderStore MobileMenusHeaderStore => mobileMenusHeaderStore ?? (mobileMenusHeaderStore = DependencyService.Get<IMobileMenusHeaderStore>());
		public IMobileMenusSubMenuDetailsStore MobileMenusSubMenuDetailsStore => mobileMenusSubMenuDetailsStore ?? (mobileMenusSubMenuDetailsStore = DependencyService.Get<IMobileMenusSubMenuDetailsStore>());
		public IXRef_Zone_WasteStore XRef_Zone_WasteStore => xRef_Zone_WasteStore ?? (xRef_Zone_WasteStore = DependencyService.Get<IXRef_Zone_WasteStore>());
		public ISystemHistoryStore SystemHistoryStore => systemHistoryStore ?? (systemHistoryStore = DependencyService.Get<ISystemHistoryStore>());
		public IHZP_HAZ_Restricted_Locn_HazClass_XRefStore HZP_HAZ_Restricted_Locn_HazClass_XRefStore => hZP_HAZ_Restricted_Locn_HazClass_XRefStore ?? (hZP_HAZ_Restricted_Locn_HazClass_XRefStore = DependencyService.Get<IHZP_HAZ_Restricted_Locn_HazClass_XRefStore>());
		public ISysParamsStore SysParamStore => sysParamStore ?? (sysParamStore = DependencyService.Get<ISysParamsStore>());
		public IUOMStore UOMStore => uOMStore ?? (uOMStore = DependencyService.Get<IUOMStore>());
		public IZoneTypeStore ZoneTypesStore => zoneTypesStore ?? (zoneTypesStore = DependencyService.Get<IZoneTypeStore>());
		public IHZP_XRef_Waste_UNNumbersStore HZP_XRef_Waste_UNNumbersStore => hZP_XRef_Waste_UNNumbersStore ?? (hZP_XRef_Waste_UNNumbersStore = DependencyService.Get<IHZP_XRef_Waste_UNNumbersStore>());
		public IClient_NextIDsStore Client_NextIDsStore => client_NextIDsStore ?? (client_NextIDsStore = DependencyService.Get<IClient_NextIDsStore>());
		public ISiteStore SiteStore => siteStore ?? (siteStore = DependencyService.Get<ISiteStore>());
		public IHZP_Business_CardsStore Business_CardsStore => business_CardsStore ?? (business_CardsStore = DependencyService.Get<IHZP_Business_CardsStore>());
		public IHZP_LabelFormatDesignStore LabelFormatDesignStore => labelFormatDesignStore ?? (labelFormatDesignStore = DependencyService.Get<IHZP_LabelFormatDesignStore>());
		public IHZP_XRef_TrackingID_HCodesStore XRef_TrackingID_HCodesStore => xRef_TrackingID_HCodesStore ?? (xRef_TrackingID_HCodesStore = DependencyService.Get<IHZP_XRef_TrackingID_HCodesStore>());
		public IHZP_XRef_Waste_HCodesStore XRef_Waste_HCodesStore => xRef_Waste_HCodesStore ?? (xRef_Waste_HCodesStore = DependencyService.Get<IHZP_XRef_Waste_HCodesStore>());
		public IHZP_Waste_CategoryStore Waste_CategoryStore => waste_CategoryStore ?? (waste_CategoryStore = DependencyService.Get<IHZP_Waste_CategoryStore>());
		public IHZP_Storage_Unit_Waste_Category_XRefStore Storage_Unit_Waste_Category_XRefStore => storage_Unit_Waste_Category_XRefStore ?? (storage_Unit_Waste_Category_XRefStore = DependencyService.Get<IHZP_Storage_Unit_Waste_Category_XRefStore>());
        public IDeletedRowsStore DeletedRowsStore => deletedRowsStore ?? (deletedRowsStore = DependencyService.Get<IDeletedRowsStore>());
        public IHZP_Batch_InfoStore Batch_InfoStore => batch_InfoStore ?? (batch_InfoStore = DependencyService.Get<IHZP_Batch_InfoStore>());
        public IHZP_InstParamsStore InstParamsStore => instParamsStore ?? (instParamsStore = DependencyService.Get<IHZP_InstParamsStore>());
        public IHZP_Waste_Master_Comah_XRefStore Waste_Master_Comah_XRefStore => waste_Master_Comah_XRefStore ?? (waste_Master_Comah_XRefStore = DependencyService.Get<IHZP_Waste_Master_Comah_XRefStore>());
        public IHZP_TrackingID_Comah_XRefStore TrackingID_Comah_XRefStore => trackingID_Comah_XRefStore ?? (trackingID_Comah_XRefStore = DependencyService.Get<IHZP_TrackingID_Comah_XRefStore>());
		public IHZP_Storage_Units_Comah_XRefStore Storage_Units_Comah_XRefStore => storage_Units_Comah_XRefStore ?? (storage_Units_Comah_XRefStore = DependencyService.Get<IHZP_Storage_Units_Comah_XRefStore>());
        public IHZP_Storage_Unit_StatusStore Storage_Unit_StatusStore => storage_Unit_StatusStore ?? (storage_Unit_StatusStore = DependencyService.Get<IHZP_Storage_Unit_StatusStore>());
        public IHZP_Compatibility_MembersStore Compatibility_MembersStore => compatibility_MembersStore ?? (compatibility_MembersStore = DependencyService.Get<IHZP_Compatibility_MembersStore>());
		public IHZP_DepartmentStore DepartmentStore => departmentStore ?? (departmentStore = DependencyService.Get<IHZP_DepartmentStore>());
        public IHZT_DangerousGoodsListStore DangerousGoodsListStore => dangerousGoodsListStore ?? (dangerousGoodsListStore = DependencyService.Get<IHZT_DangerousGoodsListStore>());
        public IHZP_ShippingIDsStore ShippingIDsStore => shippingIDsStore ?? (shippingIDsStore = DependencyService.Get<IHZP_ShippingIDsStore>());
        public IHZT_System_Activity_CodesStore System_Activity_CodesStore => system_Activity_CodesStore ?? (system_Activity_CodesStore = DependencyService.Get<IHZT_System_Activity_CodesStore>());
        public IHZT_System_Activity_TypesStore System_Activity_TypesStore => system_Activity_TypesStore ?? (system_Activity_TypesStore = DependencyService.Get<IHZT_System_Activity_TypesStore>());
		public IHZP_Disposal_Route_HeaderStore Disposal_Route_HeaderStore => disposal_Route_HeaderStore ?? (disposal_Route_HeaderStore = DependencyService.Get<IHZP_Disposal_Route_HeaderStore>());
		public IHZP_SELRIZA_Inspection_ChecksStore Inspection_ChecksStore => inspection_ChecksStore ?? (inspection_ChecksStore = DependencyService.Get<IHZP_SELRIZA_Inspection_ChecksStore>());
		public IHZP_SELRIZA_Inspection_ResultsStore Inspection_ResultsStore => inspection_ResultsStore ?? (inspection_ResultsStore = DependencyService.Get<IHZP_SELRIZA_Inspection_ResultsStore>());
		public IHZP_SELRIZA_Inspection_Results_HeaderStore Inspection_Results_HeaderStore => inspection_Results_HeaderStore ?? (inspection_Results_HeaderStore = DependencyService.Get<IHZP_SELRIZA_Inspection_Results_HeaderStore>());
		public IHZP_OnSite_DispositionStore OnSite_DispositionStore => onSite_DispositionStore ?? (onSite_DispositionStore = DependencyService.Get<IHZP_OnSite_DispositionStore>());
		public ITrackingIDHistoryStore TrackingIDHistoryStore => trackingIDHistoryStore ?? (trackingIDHistoryStore = DependencyService.Get<ITrackingIDHistoryStore>());
		public IStorageUnitHistoryStore StorageUnitHistoryStore => storageUnitHistoryStore ?? (storageUnitHistoryStore = DependencyService.Get<IStorageUnitHistoryStore>());
		public ITrackingID_ExtensionStore TrackingID_ExtensionStore => trackingID_ExtensionStore ?? (trackingID_ExtensionStore = DependencyService.Get<ITrackingID_ExtensionStore>());
		public INuclide_ListStore Nuclide_ListStore => nuclide_ListStore ?? (nuclide_ListStore = DependencyService.Get<INuclide_ListStore>());
		public IHZP_Received_UnitsStore Received_UnitsStore => received_UnitsStore ?? (received_UnitsStore = DependencyService.Get<IHZP_Received_UnitsStore>());
		public IHZP_Received_Unit_MasterStore Received_Unit_MasterStore => received_Unit_MasterStore ?? (received_Unit_MasterStore = DependencyService.Get<IHZP_Received_Unit_MasterStore>());
		public IHZP_Received_Unit_ReasonsStore Received_Unit_ReasonsStore => received_Unit_ReasonsStore ?? (received_Unit_ReasonsStore = DependencyService.Get<IHZP_Received_Unit_ReasonsStore>());
		public IHZP_CycleCountHeaderStore CycleCountHeaderStore => cycleCountHeaderStore ?? (cycleCountHeaderStore = DependencyService.Get<IHZP_CycleCountHeaderStore>());
		public IHZP_CycleCountDetailStore CycleCountDetailStore => cycleCountDetailStore ?? (cycleCountDetailStore = DependencyService.Get<IHZP_CycleCountDetailStore>());
		public IHZP_Storage_Unit_PendingStore StorageUnitPendingStore => storageUnitPendingStore ?? (storageUnitPendingStore = DependencyService.Get<IHZP_Storage_Unit_PendingStore>());
		public IHZP_Storage_Unit_RejectedStore StorageUnitRejectedStore => storageUnitRejectedStore ?? (storageUnitRejectedStore = DependencyService.Get<IHZP_Storage_Unit_RejectedStore>());
		public IHZP_XRef_Unit_Types_WeightStore XRef_Unit_Types_WeightStore => xref_Unit_Types_WeightStore ?? (xref_Unit_Types_WeightStore = DependencyService.Get<IHZP_XRef_Unit_Types_WeightStore>());
		public IHZT_USEPA_Waste_CodesStore USEPAWasteCodesStore => usepaWasteCodesStore ?? (usepaWasteCodesStore = DependencyService.Get<IHZT_USEPA_Waste_CodesStore>());
		public IHZP_USEPA_Waste_ArrayStore USEPAWasteArrayStore => usepaWasteArrayStore ?? (usepaWasteArrayStore = DependencyService.Get<IHZP_USEPA_Waste_ArrayStore>());
		public IHZP_Disposal_Route_DetailStore Disposal_Route_DetailStore => disposal_Route_DetailStore ?? (disposal_Route_DetailStore = DependencyService.Get<IHZP_Disposal_Route_DetailStore>());
		public IHZP_PrintQueueStore PrintQueueStore => printQueueStore ?? (printQueueStore = DependencyService.Get<IHZP_PrintQueueStore>());
		public IHZP_CampaignsStore CampaignsStore => campaignsStore ?? (campaignsStore = DependencyService.Get<IHZP_CampaignsStore>());
		public IContainersCombinedStore ContainersCombinedStore => containersCombinedStore ?? (containersCombinedStore = DependencyService.Get<IContainersCombinedStore>());

		/// <summary>
		/// Signs the current user out of the mobile service, running initialization first if it has
		/// not happened yet.
		/// </summary>
		public async Task LogoutAsync()
		{
			if (!IsInitialized)
				await InitializeAsync();

			// Uses the static client, so it acts on whichever client the most recent
			// initialization assigned.
			await MobileService.LogoutAsync();
		}

		/// <summary>
		/// Adds lookup indexes on the local HZP_Waste_Master table by table and column name. The
		/// names must match the table and column names the sync store created.
		/// </summary>
		void BuildWasteMasterIndexes()
		{
			var conn = DependencyService.Get<ISQLite>().GetConnection();

			conn.CreateIndex("HZP_Waste_Master_HZ_Waste", "HZP_Waste_Master", "HZ_Waste");
			// A composite index on (HZ_Waste, HZ_IsHazardous). Because HZ_Waste is its leftmost
			// column, SQLite can also use it for filters on HZ_Waste alone, alongside the
			// single-column index above.
			conn.CreateIndex("HZP_Waste_Master_HZ_Waste_HZ_IsHazardous", "HZP_Waste_Master", new string [] { "HZ_Waste", "HZ_IsHazardous"});

		}

		/// <summary>
		/// Adds indexes on the local HZP_TrackingID table, one each for HZ_Trackingid and HZ_Waste,
		/// so each can be looked up on its own.
		/// </summary>
		void BuildTrackingIDIndexes()
		{
			var conn = DependencyService.Get<ISQLite>().GetConnection();

			conn.CreateIndex("HZP_TrackingID_HZ_Trackingid", "HZP_TrackingID", "HZ_Trackingid");
			conn.CreateIndex("HZP_TrackingID_HZ_Waste", "HZP_TrackingID", "HZ_Waste");

		}

		/// <summary>
		/// Adds indexes on the local HZP_Storage_Units table: one on HZ_Unit, one on HZ_Site and
		/// one composite on (HZ_Site, HZ_UnitType).
		/// </summary>
		void BuildStorageUnitIndexes()
		{
			var conn = DependencyService.Get<ISQLite>().GetConnection();

			// This index covers the HZ_Unit column, whatever its name string says.
			conn.CreateIndex("HZP_Storage_Units_HZ_Trackingid", "HZP_Storage_Units", "HZ_Unit");
			conn.CreateIndex("HZP_Storage_Units_HZ_Site", "HZP_Storage_Units", "HZ_Site");
			conn.CreateIndex("HZP_Storage_Units_HZ_Site_HZ_UnitType", "HZP_Storage_Units", new string[] { "HZ_Site", "HZ_UnitType" });

		}

		/// <summary>
		/// The lock object that InitializeAsync uses for its check-and-set of IsInitialized. It is
		/// an instance field, so each StoreManager has its own.
		/// </summary>
		object locker = new object();
	}
}
