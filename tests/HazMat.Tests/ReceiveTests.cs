/*
 * Receives a shipped drum back to a zone through the receive view model, prints its label, and
 * syncs the received unit to the server. The second test checks that a missing unit ID is refused
 * without writing a run record. It also checks that rejected units are counted from the quantity
 * entered. Page builds the view model as the receive pages leave it: stores loaded, parameters
 * given as name/value pairs, then business card, zone and DRUM type set from those parameters.
 */
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net.Http;
using System.Threading.Tasks;
using HazMat.Clients.Portable;
using HazMat.DataObjects;
using HazMat.DataObjects.HelperObjects;
using HazMat.DataStore.Abstractions;
using HazMat.Utils.Helpers;
using Newtonsoft.Json.Linq;
using Xamarin.Forms;
using Xunit;
using static HazMat.Tests.TestSetup;

namespace HazMat.Tests
{
    /// <summary>Receive (HZ1015) through its view model, as the receive pages call it.</summary>
    public class ReceiveTests
    {
        /// <summary>
        /// Takes names and values in alternating pairs; an odd count makes the last name read past
        /// the array and throw.
        /// </summary>
        static List<HZP_MobileMenusAppletDetails> Params(params string[] nameValues)
        {
            var list = new List<HZP_MobileMenusAppletDetails>();
            for (int i = 0; i < nameValues.Length; i += 2)
                list.Add(new HZP_MobileMenusAppletDetails { HZ_ParamName = nameValues[i], HZ_ParamValue = nameValues[i + 1] });
            return list;
        }

        /// <summary>The view model as a page leaves it: lists loaded, parameters applied.</summary>
        static async Task<ReceiveViewModel> Page(params string[] nameValues)
        {
            await TestSetup.StartAsync();
            ViewModelBase.Init();
            // Labels go to FilePrinter so their text can be read back from a file.
            DependencyService.Register<HazMatDLL.IPrint, HazMat.Host.FilePrinter>();
            await Stores.StorageUnitStore.GetItemsAsync(true);
            await Stores.StorageUnitTypeStore.GetItemsAsync(true);
            await Stores.ZoneStore.GetItemsAsync(true);
            await Stores.Business_CardsStore.GetItemsAsync(true);
            await Stores.Received_Unit_ReasonsStore.GetItemsAsync(true);
            await Stores.PrinterStore.GetItemsAsync(true);
            await Stores.LabelFormatDesignStore.GetItemsAsync(true);
            await Stores.InstParamsStore.GetItemsAsync(true);
            await Stores.ZoneTypesStore.GetItemsAsync(true);
            await Stores.SiteStore.GetItemsAsync(true);
            var vm = new ReceiveViewModel(null, Params(nameValues));
            await vm.ExecuteLoadAllCommandAsync();
            // Each setter must return true, so a parameter naming an unknown card, zone or type
            // fails here rather than later.
            Assert.True(await vm.setBusinessCardByString(vm.receiveUnit.gsBUSINESSCARD));
            Assert.True(await vm.setZoneByString(vm.receiveUnit.PARAM_ZoneToReceiveTo));
            Assert.True(await vm.setStorageUnitTypeByString("DRUM"));
            return vm;
        }

        [Fact]
        public async Task ShippedDrumIsReceivedBackToTheZoneAndItsLabelPrinted()
        {
            // Moving the shipped drum to history takes a record key from this device's ID ranges.
            await TestSetup.StartAsync();
            string device = Globals.user.HZ_DeviceID;
            Globals.user.HZ_DeviceID = "RECEIVETESTS";
            try
            {
                // Both RecordKeyID and PrintJobID get a range from R0000 to RZZZZ under the test
                // device ID.
                foreach (string type in new[] { "RecordKeyID", "PrintJobID" })
                    await Stores.Client_NextIDsStore.InsertAsync(new HZP_Client_NextIDs { HZ_InstallationCode = "DEMO01", HZ_Client = "RECEIVETESTS", HZ_Seq = 1, HZ_NextIDType = type, HZ_NextID = "R0000", HZ_LastID = "RZZZZ" });
                // The device ID is restored in finally even when the receive asserts fail.
                await ReceiveShippedDrum();
            }
            finally
            {
                Globals.user.HZ_DeviceID = device;
            }
        }

        static async Task ReceiveShippedDrum()
        {
            var vm = await Page("BUSINESSCARD", "RECYC1", "ZONE", "STORE1", "PRINTER", "BT01", "LABELFORMAT", "INTERNAL", "NUMOFLABELS", "1");
            Assert.True(await vm.setStorageUnitPrinterByString(vm.receiveUnit.gsPrinterName));
            vm.NumberOfUnitLabels = vm.receiveUnit.giNoOfLabelsRequired;
            // The unit ID is set last, after printer and label count, as the pages leave it before
            // receiving.
            vm.StorageUnit = "DR000104";

            List<Msg_Action> results = await vm.PerformReceiveOperation();

            Msg_Action done = Assert.Single(results);
            // On failure the result's message becomes the assertion text.
            Assert.True(done.Type == 0, done.Message);
            Assert.StartsWith("The Container has been received back successfully to Zone", done.Message);
            var unit = (await Stores.StorageUnitStore.GetStorageUnitsByUnit(false, "DR000104")).Single();
            Assert.Equal("STORE1", unit.HZ_Zone);
            // Receiving back clears the shipped time and returns the unit to STORE1.
            Assert.Null(unit.HZ_DateTimeShipped);
            // The shipped drum's earlier state must be archived in history.
            Assert.NotEmpty(await Stores.StorageUnitHistoryStore.GetStorageUnitHistoryForUnit("DR000104"));

            Msg_Action printed = await vm.PrintLabels(done.UnitIDs, done.TrackingIDs);
            Assert.True(printed.Type == 0, printed.Message);
            Assert.Contains("UNIT DR000104", File.ReadAllText(HazMat.Host.FilePrinter.FileFor("00:06:66:00:51:8F")));

            Assert.True(await Stores.Received_UnitsStore.SyncAsync());
            // The synced received row must carry this view model's receive run string.
            Assert.Contains(await ServerRows("HZP_Received_Units"), r => (string)r["HZ_Unit"] == "DR000104" && (string)r["HZ_ReceiveRunString"] == vm.receiveUnit.currentReceiveRun);
        }

        [Fact]
        public async Task RejectedUnitsCountTheirQuantityAndAMissingUnitIDChangesNothing()
        {
            var vm = await Page("BUSINESSCARD", "RECYC1", "ZONE", "ACCUM1");
            // With no unit ID the operation is refused and no master record is written for the
            // run.
            Assert.Equal("Please specify the ID of the Container to receive back.", Assert.Single(await vm.PerformReceiveOperation()).Message);
            Assert.Empty(await Stores.Received_Unit_MasterStore.GetByReceiveRun(vm.receiveUnit.currentReceiveRun));

            // A second page with AUTOSTORAGEUNIT set, receiving a quantity of damaged units
            // without a unit ID.
            vm = await Page("BUSINESSCARD", "RECYC1", "ZONE", "ACCUM1", "AUTOSTORAGEUNIT", "YES");
            vm.Reason = vm.Reasons.Single(r => r.HZ_ReasonCode == "DAMAGED");
            vm.Quantity = "";
            vm.Quantity = "3";

            Assert.Equal(0, Assert.Single(await vm.PerformReceiveOperation()).Type);

            var run = Assert.Single(await Stores.Received_Unit_MasterStore.GetByReceiveRun(vm.receiveUnit.currentReceiveRun));
            // The 3 entered are counted as rejected, and none as received.
            Assert.Equal(0, (int)run.HZ_TotalUnitsReceived);
            Assert.Equal(3, (int)run.HZ_TotalUnitsRejected);
        }
    }
}
