/*
 * Drives a form for creating a run of numbered batches from a root value and description, and
 * optionally printing labels for each one. The bound properties read and write a shared
 * CreateBatchObject, and createBatches reads that same object directly. createBatches validates
 * the input and asks the user to confirm. It then derives each new sequence number from the
 * batches already stored under the root, inserts the batches one by one and prints labels for each
 * with a retry prompt. Finally it shows a summary, starts a background sync, and either clears the
 * form for another entry or hands the first new batch number back to the calling page.
 */
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using MvvmHelpers;
using Xamarin.Forms;
using HazMat.DataObjects;
using HazMat.DataObjects.HelperObjects;
using HazMat.Clients.Portable;
using HazMat.Utils.Helpers;
using System;
using HazMatDLL;

namespace HazMat.Clients.Portable
{
    public class CreateBatchViewModel : ViewModelBase
    {
        /// <summary>
        /// Holds every form value; the properties below wrap its fields, and createBatches reads
        /// the fields directly rather than through the properties.
        /// </summary>
        public CreateBatchObject oCreateBatch;
        /// <summary>
        /// Chooses what happens after a successful run: clear and refocus the form, or send the new
        /// batch number back and close the page.
        /// </summary>
        bool _calledFromMenu = false;
        /// <summary>
        /// Filled by PopulatePrinters; an empty collection means printers have not been loaded yet.
        /// </summary>
        public ObservableRangeCollection<HZP_Printers> Printers { get; } = new ObservableRangeCollection<HZP_Printers>();
        /// <summary>
        /// Scratch text reused by every dialog in createBatches, so each step overwrites or appends
        /// to what the previous step left.
        /// </summary>
        string msg = "";
        /// <summary>
        /// Set when the first insert of a run succeeds, and sent to the calling page when the page
        /// was not opened from the menu.
        /// </summary>
        public string batchNoOfFirstNewBatchCreated = "";

        public CreateBatchViewModel(INavigation navigation = null) : base(navigation)
        {
            oCreateBatch = new CreateBatchObject();
        }

        public CreateBatchViewModel(INavigation navigation, List<HZP_MobileMenusAppletDetails> appParams) : base(navigation)
        {
            oCreateBatch = new CreateBatchObject();
            SetParams(appParams);
        }

        void SetParams(List<HZP_MobileMenusAppletDetails> appParams)
        {
            foreach (var appParam in appParams)
            {
                switch (appParam.HZ_ParamName.Trim())
                {
                    case "Display_DrumNo":
                        break;
                    case "AllowEdit_DrumNo":
                        break;
                }
            }
        }

        public bool CalledFromMenu
        {
            get { return _calledFromMenu; }
            set
            {
                _calledFromMenu = value;
            }
        }

        /// <summary>
        /// Loads printers only while the collection is empty, so repeated calls do not reload or
        /// duplicate them; being async void, callers cannot await completion.
        /// </summary>
        public async void PopulatePrinters()
        {
            if (Printers.Count <= 0)
            {
                Printers.ReplaceRange(await StoreManager.PrinterStore.GetItemsAsync(false));
            }
        }

        /// <summary>
        /// Scans stored batch numbers that start with the prefix and returns the largest integer
        /// suffix, or 0 when the lookup returns null or nothing parses. For prefix "AB-" with
        /// "AB-1", "AB-7", "AB-x" and "AB-", the result is 7: "AB-x" fails to parse and "AB-" has
        /// no suffix.
        /// </summary>
        private async Task<int> getHighestSequenceForRoot(string prefix)
        {
            IEnumerable<HZP_Batch_Info> batches = await StoreManager.Batch_InfoStore.GetBatchesBeginningWithRootValue(prefix, false);
            int highest = 0;
            if (batches == null)
                return highest;
            foreach (var batch in batches)
            {
                int seq;
                // The length check skips numbers equal to the prefix itself; the suffix is trimmed
                // so "AB- 12" still yields 12, and negative suffixes never exceed the starting 0.
                if (batch.HZ_BatchNo != null && batch.HZ_BatchNo.Length > prefix.Length
                    && int.TryParse(batch.HZ_BatchNo.Substring(prefix.Length).Trim(), out seq) && seq > highest)
                    highest = seq;
            }
            return highest;
        }

        /// <summary>
        /// Counts every match, including ones whose suffix is not numeric, so it can exceed the
        /// highest parsed suffix; returns 0 when the store returns null.
        /// </summary>
        public async Task<int> getNumberOfBatchesBeginningWithRootValue(string batchRootValue)
        {
            IEnumerable<HZP_Batch_Info> batchesBeginningWithRoot = await StoreManager.Batch_InfoStore.GetBatchesBeginningWithRootValue(batchRootValue, false);
            if (batchesBeginningWithRoot == null)
                return 0;
            return batchesBeginningWithRoot.Count();
        }


        #region property data

        /// <summary>
        /// Root, description and count raise a change notification only when the value actually
        /// differs.
        /// </summary>
        public string BatchRootValue
        {
            get
            {
                return oCreateBatch.batchRootValue;
            }
            set
            {
                if (oCreateBatch.batchRootValue != value)
                {
                    oCreateBatch.batchRootValue = value;
                    OnPropertyChanged("BatchRootValue");
                }
            }
        }

        public string BatchDescription
        {
            get
            {
                return oCreateBatch.batchDescription;
            }
            set
            {
                if (oCreateBatch.batchDescription != value)
                {
                    oCreateBatch.batchDescription = value;
                    OnPropertyChanged("BatchDescription");
                }
            }
        }

        public int NoOfBatchesToCreate
        {
            get
            {
                return oCreateBatch.NoOfBatchesToCreate;
            }
            set
            {
                if (oCreateBatch.NoOfBatchesToCreate != value)
                {
                    oCreateBatch.NoOfBatchesToCreate = value;
                    OnPropertyChanged("NoOfBatchesToCreate");
                }
            }
        }

        /// <summary>
        /// Unlike the properties above, this setter and the label count raise a notification on
        /// every assignment, even when the value is unchanged.
        /// </summary>
        public HZP_Printers PrinterObject
        {
            get
            {
                return oCreateBatch.printerObject;
            }
            set
            {
                oCreateBatch.printerObject = value;
                OnPropertyChanged("PrinterObject");
            }
        }

        public int NumberOfLabelsToPrintPerBatch
        {
            get
            {
                return oCreateBatch.numberOfLabelsToPrintPerBatch;
            }
            set
            {
                oCreateBatch.numberOfLabelsToPrintPerBatch = value;
                OnPropertyChanged("NumberOfLabelsToPrintPerBatch");
            }
        }
        #endregion



        /// <summary>
        /// The IsBusy guard drops a second tap while a run is in progress; being async void, errors
        /// are caught and shown here rather than reaching the caller.
        /// </summary>
        public async void createBatches()
        {
            if (IsBusy)
                return;

            try
            {
                IsBusy = true;

                // Printing needs a non-iOS platform, a positive label count and a selected
                // printer; with a count but no printer this stays false, which matches the
                // "proceed without printing" choice below.
                bool printLabels = (Device.RuntimePlatform != Device.iOS && oCreateBatch.numberOfLabelsToPrintPerBatch > 0 && oCreateBatch.printerObject != null);

                if (string.IsNullOrWhiteSpace(oCreateBatch.batchRootValue))
                {
                    msg = Localize.GetString("MSG_No_Batch_Root_Value_has_been_specified");
                    await Globals.App.MainPage.DisplayAlert("", msg, Localize.GetString("Ok"));
                    return;
                }

                // A root ending in "-" would produce numbers like "AB--1", because a hyphen is
                // always added before the sequence.
                if (oCreateBatch.batchRootValue.Trim().EndsWith("-"))
                {
                    msg = Localize.GetString("MSG_Batch_Root_Value_cannot_end_in_hyphen");
                    await Globals.App.MainPage.DisplayAlert("", msg, Localize.GetString("Ok"));
                    return;
                }

                if (string.IsNullOrWhiteSpace(oCreateBatch.batchDescription))
                {
                    msg = Localize.GetString("MSG_No_Description_For_Batch_Specified");
                    await Globals.App.MainPage.DisplayAlert("", msg, Localize.GetString("Ok"));
                    return;
                }


                // Lets the user continue without labels when a count was entered but no printer
                // chosen; answering No ends the run before anything is created.
                if (oCreateBatch.numberOfLabelsToPrintPerBatch > 0 && oCreateBatch.printerObject == null)
                {
                    msg = Localize.GetString("MSG_No_of_Labels_Greater_Than_Zero_But_No_Printer_Selected");
                    msg = msg + Environment.NewLine + Environment.NewLine;
                    if (!await Globals.App.MainPage.DisplayAlert("", msg + " " + Localize.GetString("QUESTION_Proceed_Without_Printing"), Localize.GetString("Yes"), Localize.GetString("No")))
                        return;
                }


                // Check whether there are already batches that begin with the entered BatchRootValue. If so warn the user that the 
                // new batches will have a different sequence number.
                int NumberOfExistingBatchesForRoot = 0;

                HZP_Batch_Info batchInfo;
                // The lookup uses the root plus "-", so a root of "AB" matches "AB-1" but not
                // "ABC-1". The larger of the count and the highest existing suffix becomes the
                // offset for new sequence numbers.
                NumberOfExistingBatchesForRoot = await getNumberOfBatchesBeginningWithRootValue(oCreateBatch.batchRootValue + "-");
                int HighestExistingSeqForRoot = await getHighestSequenceForRoot(oCreateBatch.batchRootValue + "-");
                // The wording depends on whether any batch already exists under the root.
                if (NumberOfExistingBatchesForRoot == 0)
                {
                    msg = string.Format(Localize.GetString("MSG_Creating_X_Batches_For_Batch_ID_X"), new object[] { oCreateBatch.NoOfBatchesToCreate.ToString(), oCreateBatch.batchRootValue });
                    msg = msg + Environment.NewLine + Environment.NewLine;
                }
                else
                {
                    msg = string.Format(Localize.GetString("MSG_Already_X_Batches_For_Batch_ID_X"), new object[] { NumberOfExistingBatchesForRoot.ToString(), oCreateBatch.batchRootValue, oCreateBatch.NoOfBatchesToCreate.ToString() });
                    msg = msg + Environment.NewLine + Environment.NewLine;
                    msg = msg + string.Format(Localize.GetString("MSG_Creating_Another_X_Amount"), new object[] { oCreateBatch.NoOfBatchesToCreate.ToString() });
                    msg = msg + Environment.NewLine + Environment.NewLine;
                }

                // The label line is left out on iOS, where printLabels is always false.
                if (Device.RuntimePlatform != Device.iOS)
                {
                    if (printLabels)
                    {
                        msg += string.Format(Localize.GetString("MSG_X_Labels_will_be_Printed_for_each_Batch"), new object[] { oCreateBatch.numberOfLabelsToPrintPerBatch.ToString() });
                    }
                    else
                    {
                        msg += Localize.GetString("MSG_Batch_Labels_will_NOT_be_Printed");
                    }
                    msg = msg + Environment.NewLine + Environment.NewLine;
                }

                // Last chance to cancel; nothing has been written to the store before this point.
                if (!await Globals.App.MainPage.DisplayAlert("", msg + " " + Localize.GetString("Proceed") + "?", Localize.GetString("Yes"), Localize.GetString("No")))
                    return;

                int noOfBatchesCreated = 0;
                Msg_Action answer;
                bool Retry;

                // A count of zero or less skips the loop entirely, and the summary then reports
                // zero created.
                for (int counter = 1; counter <= oCreateBatch.NoOfBatchesToCreate; counter++)
                {
                    // Sequence numbers continue after the highest existing suffix (or the count,
                    // if larger). For example, with existing batches up to root-3 and 2 to create,
                    // the new numbers are root-4 and root-5, even if there are gaps.
                    string BatchSeqValue = (counter + Math.Max(NumberOfExistingBatchesForRoot, HighestExistingSeqForRoot)).ToString().Trim();

                    // The description gets the sequence in parentheses, so "Paint waste" becomes
                    // "Paint waste (4)" for batch 4.
                    batchInfo = new HZP_Batch_Info
                    {
                        HZ_InstallationCode = Globals.user.HZ_InstallationCode,
                        HZ_BatchNo = oCreateBatch.batchRootValue + "-" + BatchSeqValue,
                        HZ_Description = oCreateBatch.batchDescription + " (" + BatchSeqValue + ")",
                        HZ_Site = Globals.user.HZ_Site
                    };

                    // A failed insert shows an error and the loop moves on, so that sequence
                    // number is skipped and a gap is left.
                    if (await StoreManager.Batch_InfoStore.InsertAsync(batchInfo))
                    {
                        noOfBatchesCreated++;
                        if (noOfBatchesCreated == 1)
                        {
                            batchNoOfFirstNewBatchCreated = oCreateBatch.batchRootValue + "-" + BatchSeqValue;
                        }

                        if (printLabels)
                        {
                            // The power-on reminder is shown once, before the first label job of
                            // the run.
                            if (noOfBatchesCreated == 1)
                            {
                                msg = Localize.GetString("Now_going_to_print_labels_so_ensure_printer_is_powered_on");
                                await Globals.App.MainPage.DisplayAlert("", msg, Localize.GetString("Ok"));
                            }

                            Retry = true;
                            // Reprints the same batch's labels until the printer reports Type 0 or
                            // the user declines to retry; each attempt is followed by a 100 ms
                            // pause.
                            do
                            {
                                answer = await new PrintLablesForWaste().PrintLabels("", Globals.user.HZ_Site, oCreateBatch.printerObject.HZ_Printer, "",
                                    "", oCreateBatch.numberOfLabelsToPrintPerBatch, "",
                                    0, "", cEnums.eTypeOfClassification.BATCH, true, "BATCH",
                                    oCreateBatch.batchRootValue + "-" + BatchSeqValue);

                                if (answer.Type != 0)
                                {
                                    Retry = await Globals.App.MainPage.DisplayAlert("", answer.Message + " " + Localize.GetString("Retry"), Localize.GetString("Yes"), Localize.GetString("No"));
                                }
                                else
                                {
                                    Retry = false;
                                }
                                await Task.Delay(100);
                            }
                            while (Retry);
                        }
                    }
                    else
                    {
                        msg = string.Format(Localize.GetString("MSG_Error_Creating_Batch_X"), new object[] { oCreateBatch.batchRootValue + "-" + BatchSeqValue });
                        await Globals.App.MainPage.DisplayAlert("", msg, Localize.GetString("Ok"));
                    }
                }   // end of for loop

                // Three outcomes: all requested batches created, some created, or none. A
                // requested count of 0 falls into the first case.
                if (noOfBatchesCreated == oCreateBatch.NoOfBatchesToCreate)
                {
                    msg = string.Format(Localize.GetString("MSG_X_Batches_Created"), new object[] { noOfBatchesCreated.ToString() });
                }
                else if (noOfBatchesCreated > 0)
                {
                    msg = string.Format(Localize.GetString("MSG_X_of_X_Batches_Created"), new object[] { noOfBatchesCreated.ToString(), oCreateBatch.NoOfBatchesToCreate.ToString() });
                }
                else
                {
                    msg = string.Format(Localize.GetString("MSG_None_of_X_Batches_Created"), new object[] { noOfBatchesCreated.ToString(), oCreateBatch.NoOfBatchesToCreate.ToString() });
                }
                await Globals.App.MainPage.DisplayAlert("", msg, Localize.GetString("Ok"));
                // Not awaited, so the sync runs in the background while the page resets or closes.
                SyncUpdates();
                // Only a run that created at least one batch clears the form or leaves the page; a
                // run with no successes leaves the input in place to correct.
                if (noOfBatchesCreated > 0)
                {
                    if (CalledFromMenu)
                    {
                        // Clearing through the properties raises change notifications so the bound
                        // fields empty, and the message asks the page to refocus the root entry.
                        BatchRootValue = null;
                        BatchDescription = null;
                        MessagingCenter.Send<Xamarin.Forms.Application, int>(Globals.App, "CreateBatch_SetFocus_BatchRoot", 0);
                    }
                    else
                    {
                        // The calling page receives the first new batch number before this page is
                        // popped; PopAsync is not awaited.
                        MessagingCenter.Send<Xamarin.Forms.Application, string>(Globals.App, "CreateBatch_NewBatchValue", batchNoOfFirstNewBatchCreated);
                        Navigation.PopAsync();
                    }
                }
            }
            catch (Exception ex)
            {
                await Globals.App.MainPage.DisplayAlert("", ex.Message, Localize.GetString("Ok"));
            }
            finally
            {
                // Runs on every exit, including the early returns after validation messages and
                // after cancelled confirmations, so the form never stays locked.
                IsBusy = false;
            }
        }

        /// <summary>
        /// Syncs batches only when auto-sync after a transaction is "Y". It then requires that the
        /// connection is not cellular, or that cellular sync is allowed; on cellular with the
        /// allowance off, nothing is synced.
        /// </summary>
        public async void SyncUpdates()
        {
            IConnection conn = DependencyService.Get<IConnection>();
            if (Globals.AutoSyncAfterTrans_YN == "Y")
            {
                if (Globals.AllowSyncOnCellular_YN == "Y" && conn.ActiveConnectionType() == ConnectionTypes.Cellular
                    || conn.ActiveConnectionType() != ConnectionTypes.Cellular)
                {
                    await StoreManager.Batch_InfoStore.SyncAsync();
                }
            }
        }
    }
}
