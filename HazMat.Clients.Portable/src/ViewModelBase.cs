/*
 * Provides a base class for view models. It holds the page's navigation object and a store manager
 * fetched from the Xamarin.Forms DependencyService. It also has a static registration step that
 * maps every store interface to its implementation, and a query that turns storage units into
 * display rows. The query loads five reference tables whole and joins them in memory. Init must
 * run before any view model is constructed, because the StoreManager property is resolved once in
 * each instance's initializer. A view model created earlier would hold whatever DependencyService
 * returned at that moment.
 */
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
	/// <summary>
	/// Both Navigation and StoreManager are get-only, so each instance keeps the objects it
	/// captured at construction for its whole life.
	/// </summary>
	public class ViewModelBase : BaseViewModel
	{
        /// <summary>
        /// The navigation argument defaults to null, so view models that never change pages can
        /// omit it. Navigation then stays null and must not be used.
        /// </summary>
        public ViewModelBase(INavigation navigation = null)
		{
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
			// Register only records the interface-to-type mapping and resolves nothing. The order
			// of these calls therefore does not matter, even where one store may later depend on
			// another.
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
			// The StoreManager registration is the one that the StoreManager property looks up.
			// With DependencyService's default global fetch target, every view model receives the
			// same shared StoreManager instance.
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
			// Calling Init again re-registers the same mappings. Any store instances already
			// created by an earlier Get are not replaced by this method.
			DependencyService.Register<IContainersCombinedStore, ContainersCombinedStore>();
        }

        /// <summary>
        /// The units as list rows: with their last waste's description, hazard class, hazardous flag
        /// and UN image, and their unit type's and zone's descriptions. Every join is a left join
        /// that takes the first match, so a unit without a match keeps empty text.
        /// </summary>
        protected async System.Threading.Tasks.Task<System.Collections.Generic.List<Storage_Xref_Waste>> StorageUnitRowsAsync(System.Collections.Generic.IEnumerable<HZP_Storage_Units> units)
        {
            // With no units, the method returns an empty list before loading the five lookup
            // tables, so an empty screen costs no store calls. Note that units is enumerated
            // twice, once here by Any and again by the query below. A lazy sequence passed in
            // would therefore be evaluated twice.
            if (!units.Any())
                return new System.Collections.Generic.List<Storage_Xref_Waste>();

            // Each lookup table is fetched in full with GetItemsAsync(false) and materialized with
            // ToList, so the joins run in memory against a fixed snapshot. The five awaits run one
            // after another, not concurrently.
            var wasteMasters = (await StoreManager.WasteMasterStore.GetItemsAsync(false)).ToList();
            var storageUnitTypes = (await StoreManager.StorageUnitTypeStore.GetItemsAsync(false)).ToList();
            var zones = (await StoreManager.ZoneStore.GetItemsAsync(false)).ToList();
            var UN_Hazard_Classes = (await StoreManager.UN_Hazard_ClassesStore.GetItemsAsync(false)).ToList();
            var UN_Images = (await StoreManager.UN_ImagesStore.GetItemsAsync(false)).ToList();

            // Each join is a group join cut to its first match with Take(1) and padded with
            // DefaultIfEmpty. As a result, every unit yields exactly one row, in the order of
            // units, whether a key matches zero, one or several records. For example, a unit whose
            // HZ_LastWaste matches two waste masters uses only the first one in store order, and a
            // unit with no match gets a null sub. The hazard class join is keyed on the matched
            // waste's hazard class, and the image join on that class's image id. When the earlier
            // join found nothing, the key becomes string.Empty rather than dereferencing null.
            return (from unit in units
                    join wasteMaster in wasteMasters on unit.HZ_LastWaste equals wasteMaster.HZ_Waste into sxw
                    from sub in sxw.Take(1).DefaultIfEmpty()
                    join storageUnitType in storageUnitTypes on unit.HZ_UnitType equals storageUnitType.HZ_UnitType into sut
                    from sub2 in sut.Take(1).DefaultIfEmpty()
                    join zone in zones on unit.HZ_Zone equals zone.HZ_Zone into suz
                    from sub3 in suz.Take(1).DefaultIfEmpty()
                    join UN_Hazard_Class in UN_Hazard_Classes on (sub == null ? string.Empty : sub.HZ_HazardClass) equals UN_Hazard_Class.HZ_HazardClass into wmhc
                    from sub4 in wmhc.Take(1).DefaultIfEmpty()
                    join UN_Image in UN_Images on (sub4 == null ? string.Empty : sub4.HZ_Imageid) equals UN_Image.HZ_Imageid into hci
                    from sub5 in hci.Take(1).DefaultIfEmpty()
                    select new Storage_Xref_Waste
                    {
                        // Identity, location, date and campaign fields are copied straight from
                        // the unit. HZ_Waste comes from the unit's HZ_LastWaste even when no waste
                        // master matched it. Description texts fall back to string.Empty, while
                        // HZ_IsHazardous and HZ_UNImage fall back to null. IsVisible is set to
                        // true on every row produced here.
                        HZ_InstallationCode = unit.HZ_InstallationCode,
                        HZ_Unit = unit.HZ_Unit,
                        HZ_Waste = unit.HZ_LastWaste,
                        HZ_Description = sub == null ? string.Empty : sub.HZ_Description,
                        HZ_HazardClass = sub == null ? string.Empty : sub.HZ_HazardClass,
                        HZ_IsHazardous = sub == null ? null : sub.HZ_IsHazardous,
                        HZ_UNImage = sub5 == null ? null : sub5.HZ_UNImage,
                        HZ_Site = unit.HZ_Site,
                        HZ_Zone = unit.HZ_Zone,
                        HZ_ZoneDescription = sub3 == null ? string.Empty : sub3.HZ_Description,
                        HZ_Location = unit.HZ_Location,
                        HZ_UnitType = unit.HZ_UnitType,
                        HZ_UnitDescription = sub2 == null ? string.Empty : sub2.HZ_Description,
                        HZ_TopHazard = unit.HZ_TopHazard,
                        HZ_LotNumber = unit.HZ_LotNumber,
                        HZ_Clean = unit.HZ_Clean,
                        HZ_ShippingID = unit.HZ_Shippingid,
                        HZ_DateTimeShipped = unit.HZ_DateTimeShipped,
                        HZ_DateTimeDisposed = unit.HZ_DateTimeDisposed,
                        HZ_DateTimeCompliance = unit.HZ_DateTimeCompliance,
                        HZ_DateTimeCleaned = unit.HZ_DateTimeCleaned,
                        HZ_Campaign = unit.HZ_Campaign,
                        HZ_Seq = unit.HZ_Seq,
                        HZ_GPS = unit.HZ_GPS,
                        IsVisible = true
                    }).ToList();
        }

        /// <summary>
        /// Support for Settings from the static class Settings in Utils.Helpers
        /// </summary>
        public Settings Settings { get { return Settings.Current; } }
    }
}
