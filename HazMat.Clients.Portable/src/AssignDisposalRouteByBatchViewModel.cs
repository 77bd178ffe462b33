/*
 * Sets a disposal route on every container already in a chosen batch, and on the waste items
 * (tracking IDs) inside each container. The user picks a batch and a route from lists loaded once
 * from the local stores. assignDisposalRouteToContainersForBatch then confirms with the user,
 * writes each record through the stores and may start a sync. The selections are held in
 * oAssignDisposalRouteByBatch.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using HazMat.DataObjects;
using HazMat.DataStore.Abstractions;
using HazMat.Utils.Helpers;
using MvvmHelpers;
using Xamarin.Forms;

namespace HazMat.Clients.Portable
{
    public class AssignDisposalRouteByBatchViewModel : ViewModelBase
	{
        /// <summary>
        /// Holds the selected batch and disposal route that the properties below wrap.
        /// </summary>
        public AssignDisposalRouteByBatchObject oAssignDisposalRouteByBatch;

        public ObservableRangeCollection<HZP_Batch_Info> Batches { get; } = new ObservableRangeCollection<HZP_Batch_Info>();
        public ObservableRangeCollection<HZP_Disposal_Route_Header> DisposalRouteHeaders { get; } = new ObservableRangeCollection<HZP_Disposal_Route_Header>();

        string msg = "";

        // Constructor
        //
        public AssignDisposalRouteByBatchViewModel(INavigation navigation, List<HZP_MobileMenusAppletDetails> appParams) : base(navigation)
        {
            oAssignDisposalRouteByBatch = new AssignDisposalRouteByBatchObject();
        }

        #region Populate Methods

        /// <summary>
        /// Loads every batch from the store, with no site or completion filter, and only while the
        /// list is empty; later calls keep the first result.
        /// </summary>
        public async void PopulateBatches()
        {
            if (Batches.Count <= 0)
            {
                Batches.ReplaceRange(await StoreManager.Batch_InfoStore.GetItemsAsync());
            }
        }

        /// <summary>
        /// Same load-once rule as PopulateBatches, applied to the disposal route headers.
        /// </summary>
        public async void PopulateDisposalRouteHeaders()
        {
            if (DisposalRouteHeaders.Count <= 0)
            {
                DisposalRouteHeaders.ReplaceRange(await StoreManager.Disposal_Route_HeaderStore.GetItemsAsync());
            }
        }

        #endregion 

        #region Object Attributes...

        /// <summary>
        /// Change notification fires only when a different instance is assigned.
        /// </summary>
        public HZP_Batch_Info batchInfoObject
        {
            get { return oAssignDisposalRouteByBatch.batchInfoObject; }
            set
            {
                if (oAssignDisposalRouteByBatch.batchInfoObject != value)
                {
                    oAssignDisposalRouteByBatch.batchInfoObject = value;
                    OnPropertyChanged(nameof(batchInfoObject));
                }
            }
        }

        public HZP_Disposal_Route_Header disposalRouteHeaderObject
        {
            get { return oAssignDisposalRouteByBatch.disposalRouteHeaderObject; }
            set
            {
                if (oAssignDisposalRouteByBatch.disposalRouteHeaderObject != value)
                {
                    oAssignDisposalRouteByBatch.disposalRouteHeaderObject = value;
                    OnPropertyChanged("disposalRouteHeaderObject");
                }
            }
        }

        #endregion

        /// <summary>
        /// The containers come from the store at run time, not from a user-built list, so the whole
        /// batch is updated. Both selections must be present, and a batch with no containers stops
        /// with an alert before any confirmation. A failed write shows an alert but does not stop
        /// the loop.
        /// </summary>
        public async void assignDisposalRouteToContainersForBatch()
        {
            if (IsBusy) return;
            try
            {
                IsBusy = true;

                if (batchInfoObject == null)
                {
                    await Globals.App.MainPage.DisplayAlert("", Localize.GetString("MSG_You_must_select_Batch",""), Localize.GetString("Ok", ""));
                    return;
                }


                if (disposalRouteHeaderObject == null)
                {
                    await Globals.App.MainPage.DisplayAlert("", Localize.GetString("MSG_You_must_select_Disposal_Route",""), Localize.GetString("Ok", ""));
                    return;
                }

                var containers = (List<HZP_Storage_Units>)await StoreManager.StorageUnitStore.GetStorageUnitsByBatch(false, batchInfoObject.HZ_BatchNo);

                if (containers == null || containers.Count() <= 0)
                {
                    msg = String.Format(Localize.GetString("MSG_No_Containers_for_Batch_X_X",""), batchInfoObject.HZ_Description, batchInfoObject.HZ_BatchNo);
                    await Globals.App.MainPage.DisplayAlert("", msg, Localize.GetString("Ok", ""));
                    return;
                }

                msg = String.Format(Localize.GetString("MSG_X_Containers_belong_to_Batch_X_X",""), containers.Count().ToString(), batchInfoObject.HZ_Description, batchInfoObject.HZ_BatchNo);
                msg += System.Environment.NewLine + System.Environment.NewLine;
                msg += String.Format(Localize.GetString("MSG_These_Containers_will_be_assigned_to_Disposal_Route_X",""), disposalRouteHeaderObject.HZ_RouteDescription);
                msg += System.Environment.NewLine + System.Environment.NewLine;

                if (!await Globals.App.MainPage.DisplayAlert("", msg + " " + Localize.GetString("Proceed", "") + "?", Localize.GetString("Yes", ""), Localize.GetString("No", "")))
                {
                    return;
                }

                // Ok, update all storage units and all waste items within each storage unit.
                //
                var DateTimeNow = DateTime.UtcNow;
                foreach (var container in containers)
                {

                    // The route is identified by HZ_RouteID, while the confirmation text shows
                    // HZ_RouteDescription.
                    container.HZ_DisposalRouteid = disposalRouteHeaderObject.HZ_RouteID;
                    if (!await StoreManager.StorageUnitStore.UpdateAsync(container))
                    {
                        msg = String.Format(Localize.GetString("MSG_Error_setting_Disposal_Route_for_Container_X",""), container.HZ_Unit);
                        await Globals.App.MainPage.DisplayAlert("", msg, Localize.GetString("Ok", ""));
                    }

                    var wasteItems = (List<HZP_TrackingID>)await StoreManager.TrackingidStore.GetTrackingidsForStorageUnit(container.HZ_Unit);
                    foreach (var wasteItem in wasteItems)
                    {
                        wasteItem.HZ_DisposalRouteid = disposalRouteHeaderObject.HZ_RouteID;
                        if (!await StoreManager.TrackingidStore.UpdateAsync(wasteItem))
                        {
                            msg = String.Format(Localize.GetString("MSG_Error_setting_Disposal_Route_for_Waste_Items_in_Container_X", ""), container.HZ_Unit);
                            await Globals.App.MainPage.DisplayAlert("", msg, Localize.GetString("Ok", ""));
                        }
                    }
                }

                await Globals.App.MainPage.DisplayAlert("", Localize.GetString("Operation_completed",""), Localize.GetString("Ok", ""));

                // Only the route selection is cleared; the batch stays selected for another
                // assignment.
                disposalRouteHeaderObject = null; // RESET...

                SyncUpdates();
            }

            catch (Exception ex)
            {
                msg = String.Format("Exception within [assignDisposalRouteToContainersForBatch()]. Ex = {0}", ex.Message);
                await Globals.App.MainPage.DisplayAlert("", msg, Localize.GetString("Ok", ""));
            }
            finally
            {
                IsBusy = false;
            }
        }

        /// <summary>
        /// Syncs only when auto-sync is "Y" and the connection is non-cellular, or cellular sync is
        /// allowed; storage units go before tracking IDs.
        /// </summary>
        public async void SyncUpdates()
        {
            var connection = DependencyService.Get<IConnection>();

            if (Globals.AutoSyncAfterTrans_YN == "Y")
            {
                if ((Globals.AllowSyncOnCellular_YN == "Y" && connection.ActiveConnectionType() == ConnectionTypes.Cellular) || (connection.ActiveConnectionType() != ConnectionTypes.Cellular))
                {
                    await StoreManager.StorageUnitStore.SyncAsync();
                    await StoreManager.TrackingidStore.SyncAsync();
                }
            }
        }
    }
}
