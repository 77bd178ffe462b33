/*
 * Moves scanned containers (storage units) into a chosen batch for the user's site, and also
 * stamps the batch number on each container's waste items (tracking IDs). Selected state lives in
 * the shared oAddToBatchObject: the chosen batch, the pending container list and the sequence-mode
 * flag. The usual flow is: load the site's batches, set batchInfoObject, look up each scanned ID
 * with setContainerObjectByContainerID and queue it with addContainerToListOfContainers, then call
 * assignContainersToBatch. That method writes through the stores, clears the list, recounts the
 * batch and may trigger a sync.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Threading.Tasks;
using HazMat.DataObjects;
using HazMat.DataStore.Abstractions;
using HazMat.Utils.Helpers;
using MvvmHelpers;
using Xamarin.Forms;

namespace HazMat.Clients.Portable
{
    public class AddToBatchViewModel : ViewModelBase
    {
        #region Public/Internal/Private Fields...
        /// <summary>
        /// Backing state for this screen: the selected batch, the pending container list and
        /// PARAM_RunInSequenceMode. The wrapper properties below read and write it directly.
        /// </summary>
        public AddToBatchObject oAddToBatchObject;
        int _numberOfContainersAlreadyAssigned;
        HZP_Batch_Info _currentBatchInfoObject;
        HZP_Storage_Units _containerObject;
        HZP_Batch_Info _batchInfoObjectForContainersCurrentBatch;
        /// <summary>
        /// Scratch buffer for building alert text; it is overwritten before each use.
        /// </summary>
        string msg = "";
        #endregion

        public ObservableRangeCollection<HZP_Batch_Info> BatchesForSiteNotCompleted { get; } = new ObservableRangeCollection<HZP_Batch_Info>();
        public ObservableRangeCollection<HZP_Batch_Info> AllBatchesForSite { get; } = new ObservableRangeCollection<HZP_Batch_Info>();

        public AddToBatchViewModel(INavigation navigation, List<HZP_MobileMenusAppletDetails> appParams) : base(navigation)
        {
            oAddToBatchObject = new AddToBatchObject();

            SetParams(appParams);
        }

        /// <summary>
        /// Reads the applet parameters. Only SEQ_MODE_YN is acted on; any other name is ignored.
        /// </summary>
        private void SetParams(List<HZP_MobileMenusAppletDetails> appParams)
        {
            foreach (var p in appParams)
            {
                var paramName = p.HZ_ParamName.Trim();
                switch (paramName)
                {
                    case "SEQ_MODE_YN":
                        // Sequence mode turns on only when the value, uppercased and trimmed,
                        // equals "YES"; "yes " counts, while "Y" or "TRUE" leave it off.
                        oAddToBatchObject.PARAM_RunInSequenceMode = p.HZ_ParamValue.ToUpper().Trim() == "YES";
                        break;
                    default:
                        break;
                }
            }
        }

        #region Private Methods


        /// <summary>
        /// Loads only while the collection is empty, so repeat calls keep the first result and
        /// never refresh; completed batches are excluded.
        /// </summary>
        public async void PopulateBatchesForSiteNotCompleted()
        {
            if (BatchesForSiteNotCompleted.Count <= 0)
            {
                BatchesForSiteNotCompleted.ReplaceRange(await StoreManager.Batch_InfoStore.GetBatchesForSite(Globals.user.HZ_Site, includeCompleted: false));
            }
        }


        /// <summary>
        /// This set includes completed batches and is the lookup table used by the containerObject
        /// setter. It should be loaded before containers are scanned, or that lookup finds nothing.
        /// </summary>
        public async void PopulateAllBatchesForSite()
        {
            if (AllBatchesForSite.Count <= 0)
            {
                AllBatchesForSite.ReplaceRange(await StoreManager.Batch_InfoStore.GetBatchesForSite(Globals.user.HZ_Site, includeCompleted: true));
            }
        }

        /// <summary>
        /// Changing the selected batch triggers a fresh count of the containers already in it and
        /// notifies both this property and batchInfoObjectIsSet. Assigning the same instance again
        /// does nothing.
        /// </summary>
        public HZP_Batch_Info batchInfoObject
        {
            get { return oAddToBatchObject.batchInfoObject; }
            set
            {
                if (oAddToBatchObject.batchInfoObject != value)
                {
                    oAddToBatchObject.batchInfoObject = value;
                    CountNumberOfContainersAlreadyAssignedToBatch();
                    OnPropertyChanged(nameof(batchInfoObject));
                    OnPropertyChanged(nameof(batchInfoObjectIsSet));
                }
            }
        }

        /// <summary>
        /// Derives the count from the store's containers for the selected batch, with 0 when no
        /// batch is set or the store returns null. It raises the change notification itself,
        /// because the numberOfContainersAlreadyAssigned setter does not.
        /// </summary>
        private async void CountNumberOfContainersAlreadyAssignedToBatch()
        {
            if (batchInfoObject == null)
            {
                numberOfContainersAlreadyAssigned = 0;
            }
            else
            {
                var containers = (List<HZP_Storage_Units>)await StoreManager.StorageUnitStore.GetStorageUnitsByBatch(false, batchInfoObject.HZ_BatchNo);

                if (containers == null)
                {
                    numberOfContainersAlreadyAssigned = 0;
                }
                else
                {
                    numberOfContainersAlreadyAssigned = containers.Count();
                }
            }

            OnPropertyChanged(nameof(numberOfContainersAlreadyAssigned));
        }


        /// <summary>
        /// For sequence mode: if any container already in the selected batch has no HZ_Seq, it
        /// tells the user, empties the pending list and clears the batch selection.
        /// </summary>
        public async void DeselectBatchIfItContainsAnyUnsequencedContainers()
        {
            List<HZP_Storage_Units> containers = (List<HZP_Storage_Units>)await StoreManager.StorageUnitStore.GetStorageUnitsByBatch(false, batchInfoObject.HZ_BatchNo);

            if (containers != null && containers.Count() > 0)
            {
                if (containers.Where(c => c.HZ_Seq == null).Count() > 0)
                {
                    msg = Localize.GetString("MSG_Function_is_in_Seq_Mode","");
                    msg += System.Environment.NewLine + System.Environment.NewLine;
                    msg += Localize.GetString("MSG_Cant_assign_to_this_Batch_as_contains_unsequenced_Containers","");

                    await Globals.App.MainPage.DisplayAlert("", msg, Localize.GetString("Ok", ""));

                    reset();

                    batchInfoObject = null;
                }
            }
        }


        /// <summary>
        /// Returns the highest HZ_Seq in the selected batch, or 0 when the batch is empty or any
        /// container in it has no sequence. For example, sequences 3, 7 and 5 give 7, while 3 and
        /// null give 0, so numbering restarts at 1.
        /// </summary>
        async Task<int> RetrieveTheMaxSeqNoAssignedToContainerForBatch()
        {
            var containers = (await StoreManager.StorageUnitStore.GetStorageUnitsByBatch(false, batchInfoObject.HZ_BatchNo)).OrderByDescending(c => c.HZ_Seq);

            if (containers == null || containers.Count() == 0 || containers.Where(c => c.HZ_Seq == null).Count() > 0)
            {
                return 0;
            }

            var containerWithMaxSeq = containers.FirstOrDefault();

            return containerWithMaxSeq.HZ_Seq ?? 0;
        }

        #endregion

        #region List of Containers...

        /// <summary>
        /// Plain storage with no notification; CountNumberOfContainersAlreadyAssignedToBatch raises
        /// the change after setting it.
        /// </summary>
        public int numberOfContainersAlreadyAssigned
        {
            get
            {
                return _numberOfContainersAlreadyAssigned;
            }
            set
            {
                _numberOfContainersAlreadyAssigned = value;
            }
        }

        /// <summary>
        /// Records the batch that was selected when the last container was queued; reset clears it.
        /// </summary>
        public HZP_Batch_Info currentBatchInfoObject
        {
            get { return _currentBatchInfoObject; }
            set { _currentBatchInfoObject = value; }
        }
        public bool batchInfoObjectIsSet
        {
            get { return batchInfoObject != null; }
        }

        public List<HZP_Storage_Units> listContainerObjects
        {
            get { return oAddToBatchObject.listContainerObjects; }
            set { oAddToBatchObject.listContainerObjects = value; }
        }

        /// <summary>
        /// The count of containers queued for assignment, treating a null list as 0.
        /// </summary>
        public int numberOfContainersToAssign
        {
            get
            {
                if (listContainerObjects == null) { return 0; }

                return listContainerObjects.Count();
            }
        }

        public bool containerHasBeenSpecifiedAlready(string containerID)
        {
            return listContainerObjects != null & listContainerObjects.Any(pu => pu.HZ_Unit == containerID);
        }

        /// <summary>
        /// Queues whatever containerObject currently holds, so setContainerObjectByContainerID must
        /// have succeeded first.
        /// </summary>
        public void addContainerToListOfContainers()
        {
            listContainerObjects.Add(containerObject);
            currentBatchInfoObject = batchInfoObject;
            OnPropertyChanged(nameof(numberOfContainersToAssign));
        }

        public void removeContainerFromListOfContainers(string containerID)
        {
            // First throws if no queued container has this ID; when the ID is queued more than
            // once, only the first match is removed.
            listContainerObjects.Remove(listContainerObjects.First(u => u.HZ_Unit == containerID));
            OnPropertyChanged(nameof(numberOfContainersToAssign));
        }

        /// <summary>
        /// Empties the pending list after a finished assignment, or after a batch is rejected in
        /// sequence mode.
        /// </summary>
        public void reset()
        {
            listContainerObjects.Clear();
            currentBatchInfoObject = null;
            OnPropertyChanged(nameof(numberOfContainersToAssign));
        }

        #endregion 

        #region Container Object...
        /// <summary>
        /// Setting a container also resolves the batch it currently belongs to: its HZ_LotNumber is
        /// matched against AllBatchesForSite. Null or a blank lot number clears that batch.
        /// </summary>
        public HZP_Storage_Units containerObject
        {
            get { return _containerObject; }
            set
            {
                if (value == null)
                {
                    _containerObject = null;
                    batchInfoObjectForContainersCurrentBatch = null;
                    return;
                }

                _containerObject = value;

                if (String.IsNullOrWhiteSpace(_containerObject.HZ_LotNumber))
                {
                    batchInfoObjectForContainersCurrentBatch = null;
                    return;
                }

                // The batch number is uppercased and trimmed while the lot number is only
                // uppercased. Lot "b12" matches batch " B12 ", but lot "B12 " matches nothing.
                batchInfoObjectForContainersCurrentBatch = AllBatchesForSite.Where(b => b.HZ_BatchNo.ToUpper().Trim() == _containerObject.HZ_LotNumber.ToUpper()).FirstOrDefault();
            }
        }

        public HZP_Batch_Info batchInfoObjectForContainersCurrentBatch
        {
            get { return _batchInfoObjectForContainersCurrentBatch; }
            set { _batchInfoObjectForContainersCurrentBatch = value; }
        }

        /// <summary>
        /// Takes the first storage unit the store returns for the ID and returns whether one was
        /// found. The containerObject setter also resolves that container's current batch.
        /// </summary>
        public async Task<bool> setContainerObjectByContainerID(string containerID)
        {
            var containers = await StoreManager.StorageUnitStore.GetStorageUnitsByUnit(false, containerID);
            containerObject = ((List<HZP_Storage_Units>)containers).FirstOrDefault();

            if (containerObject == null)
            {
                return false;
            }
            else
            {
                return true;
            }
        }
        #endregion


        /// <summary>
        /// Runs the assignment. It checks that a batch is selected and the pending list is not
        /// empty, then asks the user to confirm. Each container and each of its tracking IDs is
        /// written separately; a failed write shows an alert but the loop carries on. The IsBusy
        /// guard drops a second call while one is running.
        /// </summary>
        public async void assignContainersToBatch()
        {
            if (IsBusy) return;
            try
            {
                IsBusy = true;

                // No Batch selected ?
                //
                if (batchInfoObject == null)
                {
                    await Globals.App.MainPage.DisplayAlert("", Localize.GetString("MSG_You_must_select_Batch",""), Localize.GetString("Ok", ""));
                    return;
                }

                // Ensure that there are storage units that need to be assigned.
                //
                if (listContainerObjects == null || listContainerObjects.Count() == 0)
                {
                    await Globals.App.MainPage.DisplayAlert("", Localize.GetString("At_Least_One_Storage_Unit_is_Required",""), Localize.GetString("Ok", ""));
                    return;
                }

                msg = String.Format(Localize.GetString("MSG_These_X_Containers_will_be_assigned_to_Batch_X_X", ""), listContainerObjects.Count().ToString(), batchInfoObject.HZ_Description, batchInfoObject.HZ_BatchNo);
                msg += System.Environment.NewLine + System.Environment.NewLine;

                if (!await Globals.App.MainPage.DisplayAlert("", msg + " " + Localize.GetString("Proceed", "") + "?", Localize.GetString("Yes", ""), Localize.GetString("No", "")))
                {
                    return;
                }

                var currentMaxSeq = 0;

                if (oAddToBatchObject.PARAM_RunInSequenceMode)
                {
                    // In sequence mode, numbering continues from the batch's current maximum: with
                    // a maximum of 7 and three queued containers, they get 8, 9 and 10.
                    currentMaxSeq = await RetrieveTheMaxSeqNoAssignedToContainerForBatch();
                }

                var DateTimeNow = DateTime.UtcNow;

                foreach (var container in oAddToBatchObject.listContainerObjects)
                {
                    container.HZ_LotNumber = oAddToBatchObject.batchInfoObject.HZ_BatchNo;

                    if (oAddToBatchObject.PARAM_RunInSequenceMode)
                    {
                        currentMaxSeq += 1;
                        container.HZ_Seq = currentMaxSeq;
                    } else {
                        // Outside sequence mode, any earlier sequence number is cleared.
                        container.HZ_Seq = null;
                    }

                    if (!await StoreManager.StorageUnitStore.UpdateAsync(container))
                    {
                        msg = String.Format(Localize.GetString("MSG_Error_setting_Batch_for_Container_X",""), container.HZ_Unit);
                        await Globals.App.MainPage.DisplayAlert("", msg, Localize.GetString("Ok", ""));
                    }

                    // Waste items follow their container into the batch, so batch numbers stay in
                    // step between the two stores.
                    var wasteItems = (List<HZP_TrackingID>)await StoreManager.TrackingidStore.GetTrackingidsForStorageUnit(container.HZ_Unit);

                    foreach (var wasteItem in wasteItems)
                    {
                        wasteItem.HZ_LotNumber = oAddToBatchObject.batchInfoObject.HZ_BatchNo;

                        if (!await StoreManager.TrackingidStore.UpdateAsync(wasteItem))
                        {
                            msg = String.Format(Localize.GetString("MSG_Error_setting_Batch_for_Waste_Items_in_Container_X", ""), container.HZ_Unit);
                            await Globals.App.MainPage.DisplayAlert("", msg, Localize.GetString("Ok", ""));
                        }
                    }
                }

                await Globals.App.MainPage.DisplayAlert("", Localize.GetString("Operation_completed",""), Localize.GetString("Ok", ""));

                // After success, the pending list is emptied, the "already assigned" count is
                // refreshed to include the new containers, and a sync is started.
                reset();

                CountNumberOfContainersAlreadyAssignedToBatch();

                SyncUpdates();
            }
            catch (Exception ex)
            {
                msg = String.Format("Exception within [assignContainersToBatch()]. Ex = {0}", ex.Message);
                await Globals.App.MainPage.DisplayAlert("", msg, Localize.GetString("Ok", ""));
            }
            finally
            {
                IsBusy = false;
            }
        }

        /// <summary>
        /// Pushes local changes only when auto-sync is "Y" and the connection is not cellular, or
        /// cellular sync is allowed. Storage units sync before tracking IDs.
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
