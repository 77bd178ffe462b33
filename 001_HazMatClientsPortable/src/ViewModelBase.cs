using System.Net.Http;
using System.Net.Http.Headers;

using System.Linq;

using MvvmHelpers;
using Xamarin.Forms;

using HazMat.DataStore.Abstractions;
using HazMat.DataObjects;
using Newtonsoft.Json.Linq;
using Newtonsoft.Json;

using HazMat.Utils.Helpers;
using HazMat.DataStore.Azure;


namespace HazMat.Clients.Portable
{
	public class ViewModelBase : BaseViewModel
	{
        /// <summary>
        /// Every instance resolves StoreManager through DependencyService while it is being
        /// constructed, so Init must run before the first view model is created. If it has not,
        /// DependencyService.Get finds no registration and StoreManager is null for the life of
        /// that instance.
        /// </summary>
        public ViewModelBase(INavigation navigation = null)
		{
			// Navigation may be null when the caller passes no navigation. Subclasses must check
			// it before they push or pop pages.
			Navigation = navigation;
		}

        /// <summary>
        /// INavigation member to support navigation between views
        /// </summary>
        protected INavigation Navigation { get; }

        /// <summary>
        /// Services.StoreManager member to support data Access to abstract services
        /// </summary>
        protected IStoreManager StoreManager { get; } = DependencyService.Get<IStoreManager>();

        /// <summary>
        /// Registers the data store services
        /// </summary>
        /// <param name="mock">bool for mock use defaults to true</param>
        public static void Init(bool mock = true)
        {
			// Register our storage service
			DependencyService.Register<IWasteMasterStore, WasteMasterStore>();
			// Register only records which implementation type answers each interface. No store is
			// built here. DependencyService creates an instance on the first Get and, with the
			// default global fetch, returns that same instance afterwards. So the order of these
			// lines does not matter, and registering the same interface twice replaces the earlier
			// mapping.
			DependencyService.Register<IStorageUnitStore, StorageUnitStore>();
			DependencyService.Register<IStorageUnitTypeStore, StorageUnitTypesStore>();
			DependencyService.Register<IZoneStore, ZoneStore>();
			DependencyService.Register<IUN_ImagesStore, UN_ImagesStore>();
			DependencyService.Register<IUN_Hazard_ClassesStore, UN_Hazard_ClassesStore>();
			DependencyService.Register<ITrackingidStore, TrackingidStore>();
			DependencyService.Register<ILabSmallContainersStore, LabSmallContainersStore>();
			DependencyService.Register<IPrinterStore, PrinterStore>();
			DependencyService.Register<IProjectStore, ProjectStore>();
			DependencyService.Register<IScaleStore, ScaleStore>();
			DependencyService.Register<IUOMTypeStore, UOMTypeStore>();
			DependencyService.Register<IMobileMenusAppletDetailsStore, MobileMenusAppletDetailsStore>();
			DependencyService.Register<IMobileMenusAppletHeaderStore, MobileMenusAppletHeaderStore>();
			DependencyService.Register<IMobileMenusHeaderStore, MobileMenusHeaderStore>();
			DependencyService.Register<IMobileMenusSubMenuDetailsStore, MobileMenusSubMenuDetailsStore>();
			DependencyService.Register<IXRef_Zone_WasteStore, XRef_Zone_WasteStore>();
			DependencyService.Register<ISystemHistoryStore, SystemHistoryStore>();
			// The store manager is registered among the individual stores. It is only constructed
			// on the first Get, after Init has returned, so any stores it resolves are already
			// registered by then, wherever this line sits in the list.
			DependencyService.Register<IStoreManager, StoreManager>();
			DependencyService.Register<IHZP_HAZ_Restricted_Locn_HazClass_XRefStore, HZP_HAZ_Restricted_Locn_HazClass_XRefStore>();
			DependencyService.Register<ISysParamsStore, SysParamsStore>();
			DependencyService.Register<IUOMStore, UOMStore>();
			DependencyService.Register<IZoneTypeStore, ZoneTypesStore>();
			DependencyService.Register<IHZP_XRef_Waste_UNNumbersStore, HZP_XRef_Waste_UNNumbersStore>();
			DependencyService.Register<IClient_NextIDsStore, Client_NextIDsStore>();
			DependencyService.Register<ISiteStore, SiteStore>();
			DependencyService.Register<IHZP_Business_CardsStore, HZP_Business_CardsStore>();
			DependencyService.Register<IHZP_LabelFormatDesignStore, HZP_LabelFormatDesignStore>();
			DependencyService.Register<IHZP_XRef_TrackingID_HCodesStore, HZP_XRef_TrackingID_HCodesStore>();
			DependencyService.Register<IHZP_XRef_Waste_HCodesStore, HZP_XRef_Waste_HCodesStore>();
			DependencyService.Register<IHZP_Waste_CategoryStore, HZP_Waste_CategoryStore>();
			DependencyService.Register<IHZP_Storage_Unit_Waste_Category_XRefStore, HZP_Storage_Unit_Waste_Category_XRefStore>();
			DependencyService.Register<IDeletedRowsStore, DeletedRowsStore>();
			DependencyService.Register<IHZP_Batch_InfoStore, HZP_Batch_InfoStore>();
			DependencyService.Register<IHZP_InstParamsStore, HZP_InstParamsStore>();
			DependencyService.Register<IHZP_Storage_Units_Comah_XRefStore, HZP_Storage_Units_Comah_XRefStore>();
			DependencyService.Register<IHZP_Waste_Master_Comah_XRefStore, HZP_Waste_Master_Comah_XRefStore>();
			DependencyService.Register<IHZP_TrackingID_Comah_XRefStore, HZP_TrackingID_Comah_XRefStore>();
			DependencyService.Register<IHZP_Storage_Unit_StatusStore, HZP_Storage_Unit_StatusStore>();
			DependencyService.Register<IHZP_Compatibility_MembersStore, HZP_Compatibility_MembersStore>();
			DependencyService.Register<IHZP_DepartmentStore, HZP_DepartmentStore>();
			DependencyService.Register<IHZT_DangerousGoodsListStore, HZT_DangerousGoodsListStore>();
			DependencyService.Register<IHZP_ShippingIDsStore, HZP_ShippingIDsStore>();
			DependencyService.Register<IHZT_System_Activity_CodesStore, HZT_System_Activity_CodesStore>();
			DependencyService.Register<IHZT_System_Activity_TypesStore, HZT_System_Activity_TypesStore>();
			DependencyService.Register<IHZP_Disposal_Route_HeaderStore, HZP_Disposal_Route_HeaderStore>();
			DependencyService.Register<IHZP_SELRIZA_Inspection_ChecksStore, HZP_SELRIZA_Inspection_ChecksStore>();
			DependencyService.Register<IHZP_SELRIZA_Inspection_ResultsStore, HZP_SELRIZA_Inspection_ResultsStore>();
			DependencyService.Register<IHZP_SELRIZA_Inspection_Results_HeaderStore, HZP_SELRIZA_Inspection_Results_HeaderStore>();
			DependencyService.Register<IHZP_OnSite_DispositionStore, HZP_OnSite_DispositionStore>();
			DependencyService.Register<IStorageUnitHistoryStore, StorageUnitHistoryStore>();
			DependencyService.Register<ITrackingIDHistoryStore, TrackingidHistoryStore>();
			DependencyService.Register<ITrackingID_ExtensionStore, TrackingidExtensionStore>();
			DependencyService.Register<INuclide_ListStore, Nuclide_ListStore>();
			DependencyService.Register<IHZP_Received_UnitsStore, HZP_Received_UnitsStore>();
			DependencyService.Register<IHZP_Received_Unit_MasterStore, HZP_Received_Unit_MasterStore>();
			DependencyService.Register<IHZP_Received_Unit_ReasonsStore, HZP_Received_Unit_ReasonsStore>();
			DependencyService.Register<IHZP_CycleCountHeaderStore, HZP_CycleCountHeaderStore>();
			DependencyService.Register<IHZP_CycleCountDetailStore, HZP_CycleCountDetailStore>();
			DependencyService.Register<IHZP_Storage_Unit_PendingStore, HZP_Storage_Unit_PendingStore>();
			DependencyService.Register<IHZP_Storage_Unit_RejectedStore, HZP_Storage_Unit_RejectedStore>();
			DependencyService.Register<IHZP_XRef_Unit_Types_WeightStore, HZP_XRef_Unit_Types_WeightStore>();
			DependencyService.Register<IHZT_USEPA_Waste_CodesStore, HZT_USEPA_Waste_CodesStore>();
			DependencyService.Register<IHZP_USEPA_Waste_ArrayStore, HZP_USEPA_Waste_ArrayStore>();
			DependencyService.Register<IHZP_Disposal_Route_DetailStore, HZP_Disposal_Route_DetailStore>();
			DependencyService.Register<IHZP_PrintQueueStore, HZP_PrintQueueStore>();
			DependencyService.Register<IHZP_CampaignsStore, HZP_CampaignsStore>();
			// A new store needs a line here as well as its interface. Without it, a Get for that
			// interface returns null rather than failing at startup.
			DependencyService.Register<IContainersCombinedStore, ContainersCombinedStore>();
        }

        /// <summary>
        /// Support for Settings from the static class Settings in Utils.Helpers
        /// </summary>
        public Settings Settings { get { return Settings.Current; } }
    }
}
