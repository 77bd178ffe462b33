/*
 * A view model for picking a site and zone: it loads sites and zones from the StoreManager stores
 * and matches the signed-in user's default site and zone by name. ExecuteLoadAllCommandAsync is
 * the main path. It fills Sites, resolves Site from Globals.user, then reloads Zones for that site
 * before resolving Zone. Site, Department and ZoneType raise no change events of their own, so the
 * loader raises them by name at the end. SyncCreated pushes three stores when global flags and the
 * connection type allow it.
 */
using System;
using System.Threading.Tasks;
using MvvmHelpers;
using System.Windows.Input;
using Xamarin.Forms;
using System.Collections.Generic;
using HazMat.DataObjects;
using HazMat.Utils.Helpers;
using System.Diagnostics;
using System.Linq;

namespace HazMat.Clients.Portable
{
    public class SetZoneViewModel : ViewModelBase
    {
        /// <summary>
        /// Set only from the SHOWSITE applet parameter, and stays false when that parameter is
        /// absent.
        /// </summary>
        public bool ShowSite;
        public ObservableRangeCollection<HZP_Zone> Zones { get; set; } = new ObservableRangeCollection<HZP_Zone>();
        public ObservableRangeCollection<HZP_Site> Sites { get; } = new ObservableRangeCollection<HZP_Site>();

        private HZP_Site _Site;
        public HZP_Department PreviousDepart;
        public HZP_Zone_Types PreviousZoneType;
        /// <summary>
        /// Updated by the Zone setter every time Zone changes.
        /// </summary>
        public HZP_Zone PreviousZone;
 
       
        public SetZoneViewModel(INavigation navigation, List<HZP_MobileMenusAppletDetails> appParams):base(navigation)
        {
                SetParams(appParams);

		}
        public async void SyncCreated()
        {
            IConnection connection = DependencyService.Get<IConnection>();
            if (Globals.AutoSyncAfterTrans_YN == "Y")
            {
                // Because && binds tighter than ||, any non-cellular connection syncs, and a
                // cellular one syncs only when AllowSyncOnCellular_YN is "Y".
                if (Globals.AllowSyncOnCellular_YN == "Y" && connection.ActiveConnectionType() == ConnectionTypes.Cellular || connection.ActiveConnectionType() != ConnectionTypes.Cellular)
                {
                    // Each store finishes syncing before the next one starts.
                    await StoreManager.StorageUnitStore.SyncAsync();
                    await StoreManager.TrackingidStore.SyncAsync();
                    await StoreManager.SystemHistoryStore.SyncAsync();
                }
            }
        }

        public HZP_Site Site
        {
            get { return _Site; }
            set
            {
                if (_Site != value)
                {
                    _Site = value;
                }
            }
        }
        private HZP_Zone _Zone;
        public HZP_Zone Zone
        {
            get { return _Zone; }
            set
            {
                if (_Zone != value)
                {
                    _Zone = value;
                    OnPropertyChanged();
                    PreviousZone = _Zone;
                }
            }
        }
        public bool Remember { get; set; }
        private HZP_Department _Department;
        public HZP_Department Department
        {
            get { return _Department; }
            set
            {
                if (_Department != value)
                {
                    _Department = value;
                }
            }
        }
        private HZP_Zone_Types _ZoneType;
        public HZP_Zone_Types ZoneType
        {
            get { return _ZoneType; }
            set
            {
                if (_ZoneType != value)
                {
                    _ZoneType = value;
                }
            }
        }

        private void SetParams(List<HZP_MobileMenusAppletDetails> appParams)
        {
            foreach (HZP_MobileMenusAppletDetails parm in appParams)
            {
                // Parameter names are trimmed before matching, and names other than SHOWSITE are
                // ignored.
                string paramName = parm.HZ_ParamName.Trim();

                switch (paramName)
                {
                    case "SHOWSITE":
                        // Only an exact "YES" after trimming turns ShowSite on, so "yes" gives
                        // false.
                        if (parm.HZ_ParamValue.Trim() == "YES")
                        {
                            ShowSite = true;
                        }
                        else { ShowSite = false; }
                        break;
                }
            }
        }
        public async Task<HZP_Zone> setZoneByString(string zone)
		{
            await getZones();
            // Zones is first reloaded for the current Site. The stored name is uppercased and
            // trimmed, but the argument is only uppercased, so "a1" matches a stored " A1 " while
            // " a1" does not.
            var result = Zones.Where(z => z.HZ_Zone.ToUpper().Trim() == zone.ToUpper()).FirstOrDefault();
            if (result == null){ return null; }
            return result;
        }

        public async Task<bool> getDepartments()
        {
            if (Site == null)
            {
                // Zones gets a new empty instance when no site is chosen.
                Zones = new ObservableRangeCollection<HZP_Zone>();
                
            }
            OnPropertyChanged("Departments");
            return true;

        }
 
        public async Task<bool> getZones()
		{
			if (Site == null)
            {
				Zones = new ObservableRangeCollection<HZP_Zone>();
			}
            else
            {
                // A new collection instance replaces Zones, and the property has no notifying
                // setter, so the explicit "Zones" event below is what lets bindings see it.
                Zones = new ObservableRangeCollection<HZP_Zone>();
                Zones.ReplaceRange(await StoreManager.ZoneStore.GetItemsForSiteAsync(Site.HZ_Site));
   
            }
			OnPropertyChanged("Zones");
            return true;
		}
        public async Task<HZP_Site> setSiteByString(string site)
        {
            // The store is read only while Sites is empty, and later calls reuse the cached list.
            if (Sites.Count <= 0)
            {
                Sites.ReplaceRange(await StoreManager.SiteStore.GetItemsAsync(false));
            }
            // This assigns the Site property itself, so a failed match also clears Site.
            Site = Sites.Where(z => z.HZ_Site.ToUpper().Trim() == site.ToUpper()).FirstOrDefault();
            if (Site == null) { return null; }
            return Site;
        }
		ICommand forceRefreshCommand;
		public ICommand ForceRefreshCommand =>
		forceRefreshCommand ?? (forceRefreshCommand = new Command(async () => await ExecuteForceRefreshCommandAsync()));

		async Task ExecuteForceRefreshCommandAsync()
		{
			await ExecuteLoadAllCommandAsync(true);
		}
        public async Task<IEnumerable<HZP_Zone_Types>> getZoneTypes()
        {
            return await StoreManager.ZoneTypesStore.GetItemsAsync(false);

        }
		async Task<IEnumerable<HZP_Zone>> getZones(bool force)
		{
            // Returns every stored zone, not filtered by site, unlike the parameterless getZones.
            return await StoreManager.ZoneStore.GetItemsAsync(false);
		}
		async Task<IEnumerable<HZP_Site>> getSites(bool force)
		{
			return await StoreManager.SiteStore.GetItemsAsync(false);
		}
		ICommand loadAllCommand;
		public ICommand LoadAllCommand =>
			loadAllCommand ?? (loadAllCommand =
				new Command<bool>(async (f) => await ExecuteLoadAllCommandAsync(f)));

		public async Task<bool> ExecuteLoadAllCommandAsync(bool force = false)
		{
			// Returns false and does nothing while another load is running.
			if (IsBusy)
			{
				return false;
			}

			try
			{
				force = false;
				IsBusy = true;
                // The order matters: Site has to be resolved before getZones() can filter zones by
                // site, and the zone lookup depends on that filtered list.
                Zones.ReplaceRange(await getZones(force));
				Sites.ReplaceRange(await getSites(force));
				Site = await setSiteByString(Globals.user.HZ_Site);
				await setZoneByString(Globals.user.HZ_Zone);
				await getZones(); ;

				var zone = await setZoneByString(Globals.user.HZ_Zone);
                
				// Stays null when the user's zone is not among the site's zones.
				Zone = zone;
				// These events are raised by hand because the Site, Department and ZoneType
				// setters raise none.
				OnPropertyChanged("Site");
				OnPropertyChanged("Department");
				OnPropertyChanged("ZoneType");
				OnPropertyChanged("Zone");


			}
			catch (Exception exception)
			{
				// Exceptions are only written to debug output, so the method still returns true.
				Debug.WriteLine(@" ERROR {0}", exception.Message);
			}
			finally
			{
				// Runs even after an exception, so a failed load does not block later loads.
				IsBusy = false;
			}

			return true;

		}



	}
}
