using System;
using System.Threading.Tasks;
using System.Windows.Input;

using Xamarin.Forms;

using MvvmHelpers;
using System.Linq;
using HazMat.DataObjects;
using HazMat.Utils.Helpers;
using HazMat.DataStore.Abstractions;

namespace HazMat.Clients.Portable
{
    /// <summary>
    /// Viewmodel for the "Cycle Count For Zone" screen:
    /// this screen is how the user chooses the zone that requires a cycle count.
    /// </summary>
    public partial class CycleCountViewModel : ViewModelBase
    {
        /// <summary>
        /// Fires when this viewModel is initialized.
        /// </summary>
        public ICommand LoadLists => loadLists ??
                (loadLists = new Command<bool>(async (f) => await ExecuteLoadLists(f)));

        /// <summary>
        /// Loads Zones and Batches if they haven't been loaded already.
        /// </summary>
        /// <param name="force">not used</param>
        /// <returns></returns>
        async Task<bool> ExecuteLoadLists(bool force = false)
        {
            // A second run while one is in progress returns false without loading anything.
            if (IsBusy)
            {
                return false;
            }

            try
            {
                force = false;

                // IsBusy must be set inside the try so the finally always clears it, even when a
                // store call throws.
                IsBusy = true;

                if (UnitIDOrBatchID == null)
                    UnitIDOrBatchID = string.Empty;

                // A list that already holds items is kept as is, so each list is fetched only
                // once; only an empty list is loaded.
                if (Zones.Count <= 0)
                    Zones.ReplaceRange(await getZones());

                if (Batches.Count <= 0)
                    Batches.ReplaceRange(await StoreManager.Batch_InfoStore.GetItemsAsync());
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

        /// <summary>
        /// Creates and issues new Cycle Count Details,
        /// using a Unit as parameter,
        /// the unit must be the old one.
        /// </summary>
        /// <param name="unit"></param>
        async void ExecuteAddUnitToCycleCount(Storage_Xref_Waste unit)
        {
            // The header is stamped and saved before the detail changes, so its activity date and
            // user record every add or remove.
            CycleCountHeader.HZ_LastActivityDate = DateTime.Now;
            CycleCountHeader.HZ_LastUserID = Globals.user.HZ_User;

            await StoreManager.CycleCountHeaderStore.UpdateAsync(CycleCountHeader);

            var currentDetail =
                await StoreManager.CycleCountDetailStore.GetCycleCountForUnit(unit.HZ_Unit);

            // Every existing detail for this unit is removed first, so a unit counted again keeps
            // a single detail row.
            foreach (var d in currentDetail)
                await StoreManager.CycleCountDetailStore.RemoveAsync(d);

            var cd = new HZP_CycleCountDetail()
            {
                HZ_CycleCountID = CycleCountHeader.HZ_CycleCountID,
                HZ_Unit = unit.HZ_Unit,
                HZ_Site = Globals.user.HZ_Site,
                HZ_Zone = ZoneToCylceCount.HZ_Zone,
                HZ_PrevSite = unit.HZ_Site,
                HZ_PrevZone = unit.HZ_Zone,
                HZ_DateCounted = DateTime.Now,
                HZ_UserCounted = Globals.user.HZ_User,
                HZ_Processed_YN = "N"
            };

            await StoreManager.CycleCountDetailStore.InsertAsync(cd);
        }

        /// <summary>
        /// Cancels the cycle count of a unit.
        /// </summary>
        /// <param name="unit"></param>
        async void ExecuteRemoveUnitFromCycleCount(Storage_Xref_Waste unit)
        {
            CycleCountHeader.HZ_LastActivityDate = DateTime.Now;
            CycleCountHeader.HZ_LastUserID = Globals.user.HZ_User;

            await StoreManager.CycleCountHeaderStore.UpdateAsync(CycleCountHeader);

            var currentDetail =
                await StoreManager.CycleCountDetailStore.GetCycleCountForUnit(unit.HZ_Unit);

            foreach (var d in currentDetail)
                await StoreManager.CycleCountDetailStore.RemoveAsync(d);
        }

        async Task<System.Collections.Generic.IEnumerable<HZP_Zone>> getZones(bool force = false)
        {
            // The cast assumes the store returns a List; any other IEnumerable type throws
            // InvalidCastException here.
            return (System.Collections.Generic.List<HZP_Zone>)await StoreManager.ZoneStore.GetItemsAsync();
        }

        /// <summary>
        /// Syncs the transactions done to the datastores if needed.
        /// </summary>
        public async void SyncCreated()
        {
            IConnection connection = DependencyService.Get<IConnection>(DependencyFetchTarget.GlobalInstance);

            // Sync runs only when auto sync is on, and on a cellular connection only if cellular
            // sync is also allowed; any other connection type always qualifies.
            if (Globals.AutoSyncAfterTrans_YN == "Y" &&
                ((Globals.AllowSyncOnCellular_YN == "Y" && connection.ActiveConnectionType() == ConnectionTypes.Cellular) || (connection.ActiveConnectionType() != ConnectionTypes.Cellular)))
            {
                // These three stores sync one after another in this order; a failure stops the
                // ones after it.
                await StoreManager.Client_NextIDsStore.SyncAsync();
                await StoreManager.StorageUnitStore.SyncAsync();
                await StoreManager.SystemHistoryStore.SyncAsync();
            }
        }

    }
}
