/*
 * Gathers the app's local data access behind one object. It offers a readiness flag, set-up, a
 * sync across stores, a drop of local data, sign-out and 67 get-only store properties. A caller
 * reaches a table through its property and then uses that store's calls, e.g.
 * StorageUnitStore.GetStorageUnitsByZone for a zone's units. The stores shown derive from
 * IBaseStore, so each offers the same read, insert, update, remove, sync and table-drop calls. How
 * set-up, sync and drop reach the single stores is left to the implementation.
 */
using System.Threading.Tasks;

namespace HazMat.DataStore.Abstractions
{
    /// <summary>
    /// The local store: one store per synced table, set up once, synced, dropped and signed out
    /// together.
    /// </summary>
    public interface IStoreManager
    {
        /// <summary>
        /// Any holder of the interface can set this flag. Nothing here ties it to InitializeAsync,
        /// so the flag and the set-up must be kept in step by the code that uses them.
        /// </summary>
        bool IsInitialized { get; set; }
        Task InitializeAsync();
        /// <summary>
        /// Returns one bool for the whole run, so a caller learns a single outcome and not one per
        /// store. A store's own SyncAsync also reports a bool.
        /// </summary>
        Task<bool> SyncAllAsync(bool syncUserSpecific);
        /// <summary>
        /// Declared void although named Async, so a caller cannot await it or observe its failure
        /// through a task. IBaseStore's DropTable is likewise void.
        /// </summary>
        void DropEverythingAsync();
        Task LogoutAsync();

        /// <summary>
        /// Every store property has only a getter, so a store cannot be replaced through this
        /// interface.
        /// </summary>
        IWasteMasterStore WasteMasterStore { get; }
        IStorageUnitStore StorageUnitStore { get; }
        IStorageUnitTypeStore StorageUnitTypeStore { get; }
        IZoneStore ZoneStore { get; }
        IUN_ImagesStore UN_ImagesStore { get; }
        IUN_Hazard_ClassesStore UN_Hazard_ClassesStore { get; }
        ITrackingidStore TrackingidStore { get; }
        ILabSmallContainersStore LabSmallContainersStore { get; }
        IPrinterStore PrinterStore { get; }
        IProjectStore ProjectStore { get; }
        IScaleStore ScaleStore { get; }
        IUOMTypeStore UOMTypeStore { get; }
        IMobileMenusAppletDetailsStore MobileMenusAppletDetailsStore { get; }
        IMobileMenusAppletHeaderStore MobileMenusAppletHeaderStore { get; }
        IMobileMenusHeaderStore MobileMenusHeaderStore { get; }
        IMobileMenusSubMenuDetailsStore MobileMenusSubMenuDetailsStore { get; }
        IXRef_Zone_WasteStore XRef_Zone_WasteStore { get; }
        ISystemHistoryStore SystemHistoryStore { get; }
        IHZP_HAZ_Restricted_Locn_HazClass_XRefStore HZP_HAZ_Restricted_Locn_HazClass_XRefStore { get; }
        /// <summary>
        /// Property names do not always match their types. SysParamStore is an ISysParamsStore, and
        /// Inspection_ChecksStore is an IHZP_SELRIZA_Inspection_ChecksStore.
        /// </summary>
        ISysParamsStore SysParamStore { get; }
        IUOMStore UOMStore { get; }
        IZoneTypeStore ZoneTypesStore { get; }
        IHZP_XRef_Waste_UNNumbersStore HZP_XRef_Waste_UNNumbersStore { get; }
        IClient_NextIDsStore Client_NextIDsStore { get; }
        ISiteStore SiteStore { get; }
        IHZP_Business_CardsStore Business_CardsStore { get; }
        IHZP_LabelFormatDesignStore LabelFormatDesignStore { get; }
        IHZP_XRef_TrackingID_HCodesStore XRef_TrackingID_HCodesStore { get; }
        IHZP_XRef_Waste_HCodesStore XRef_Waste_HCodesStore { get; }
        IHZP_Waste_CategoryStore Waste_CategoryStore { get; }
        IHZP_Storage_Unit_Waste_Category_XRefStore Storage_Unit_Waste_Category_XRefStore { get; }
        IDeletedRowsStore DeletedRowsStore { get; }
        IHZP_Batch_InfoStore Batch_InfoStore { get; }
        IHZP_InstParamsStore InstParamsStore { get; }
        IHZP_Waste_Master_Comah_XRefStore Waste_Master_Comah_XRefStore { get; }
        IHZP_TrackingID_Comah_XRefStore TrackingID_Comah_XRefStore { get; }
        IHZP_Storage_Units_Comah_XRefStore Storage_Units_Comah_XRefStore { get; }
        IHZP_Storage_Unit_StatusStore Storage_Unit_StatusStore { get; }
        IHZP_Compatibility_MembersStore Compatibility_MembersStore { get; }
        IHZP_DepartmentStore DepartmentStore { get; }
        IHZT_DangerousGoodsListStore DangerousGoodsListStore { get; }
        IHZP_ShippingIDsStore ShippingIDsStore { get; }
        IHZT_System_Activity_CodesStore System_Activity_CodesStore { get; }
        IHZT_System_Activity_TypesStore System_Activity_TypesStore { get; }
        IHZP_Disposal_Route_HeaderStore Disposal_Route_HeaderStore { get; }
        IHZP_SELRIZA_Inspection_ChecksStore Inspection_ChecksStore { get; }
        IHZP_SELRIZA_Inspection_ResultsStore Inspection_ResultsStore { get; }
        IHZP_SELRIZA_Inspection_Results_HeaderStore Inspection_Results_HeaderStore { get; }
        IHZP_OnSite_DispositionStore OnSite_DispositionStore { get; }
        ITrackingIDHistoryStore TrackingIDHistoryStore { get; }
        IStorageUnitHistoryStore StorageUnitHistoryStore { get; }
        ITrackingID_ExtensionStore TrackingID_ExtensionStore { get; }
        INuclide_ListStore Nuclide_ListStore { get; }
        IHZP_Received_UnitsStore Received_UnitsStore { get; }
        IHZP_Received_Unit_MasterStore Received_Unit_MasterStore { get; }
        IHZP_Received_Unit_ReasonsStore Received_Unit_ReasonsStore { get; }
        IHZP_CycleCountHeaderStore CycleCountHeaderStore { get; }
        IHZP_CycleCountDetailStore CycleCountDetailStore { get; }
        IHZP_Storage_Unit_PendingStore StorageUnitPendingStore { get; }
        IHZP_Storage_Unit_RejectedStore StorageUnitRejectedStore { get; }
        IHZP_XRef_Unit_Types_WeightStore XRef_Unit_Types_WeightStore { get; }
        IHZT_USEPA_Waste_CodesStore USEPAWasteCodesStore { get; }
        IHZP_USEPA_Waste_ArrayStore USEPAWasteArrayStore { get; }
        IHZP_Disposal_Route_DetailStore Disposal_Route_DetailStore { get; }
        IHZP_PrintQueueStore PrintQueueStore { get; }
        IHZP_CampaignsStore CampaignsStore { get; }
        IContainersCombinedStore ContainersCombinedStore { get; }
    }
}
