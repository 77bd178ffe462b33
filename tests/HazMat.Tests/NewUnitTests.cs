/*
 * Creates a new storage unit through its view model after a full sync, then checks the unit
 * locally, on the server and in the printer's output file. A second test gives an unknown unit
 * type and checks that no unit is created. OpenAsync sets zone, type, UOM type, printer and label
 * count the way the page's parameter validation does. It then names the unit, so both tests start
 * from the same state.
 */
using System.IO;
using System.Linq;
using System.Net.Http;
using System.Threading.Tasks;
using HazMat.Clients.Portable;
using HazMat.DataObjects;
using HazMat.DataStore.Abstractions;
using HazMat.Host;
using HazMat.Utils.Helpers;
using Newtonsoft.Json.Linq;
using Xamarin.Forms;
using Xunit;
using static HazMat.Tests.TestSetup;

namespace HazMat.Tests
{
    /// <summary>New unit (HZ1022) through its view model, as the menu's tabbed page runs it.</summary>
    public class NewUnitTests
    {
        /// <summary>The host's services and the stores registered as App has them, the site's data pulled.</summary>
        internal static async Task SyncedAsync()
        {
            // Starts the server replacement, registers the host's services and syncs every store.
            await TestSetup.StartAsync();
            Program.Register();
            ViewModelBase.Init();
            // Fails at once if the sync does not succeed, so later asserts never run against
            // partly filled stores.
            Assert.True(await Stores.SyncAllAsync(true));
        }

        static async Task<NewUnitViewModel> OpenAsync(string unit, string unitType)
        {
            await SyncedAsync();
            // The view model gets the stored menu parameters for New Unit. The printer name and
            // label count read below come from newUnit rather than being set by the test.
            var appParams = (await Stores.MobileMenusAppletDetailsStore.GetMobileMenusAppletDetailsByApp(false, "MAIN", "New Unit")).ToList();
            var vm = new NewUnitViewModel(null, appParams);
            // As the basic page's and the printing page's ValidateTheParameters set them.
            await vm.setCreateZoneByString("STORE1");
            // An unknown type leaves StorageUnitType null, which the second test relies on.
            await vm.setStorageUnitTypeByString(unitType);
            await vm.setUomTypeByString("%AGE");
            await vm.setStorageUnitPrinterByString(vm.newUnit.gsPrinterName);
            vm.NumberOfUnitLabels = vm.newUnit.giNoOfLabelsRequired;
            vm.StorageUnit = unit;
            return vm;
        }

        [Fact]
        public async Task NewUnitIsCreatedInTheZoneAndItsLabelPrinted()
        {
            var vm = await OpenAsync("DRNU0001", "DRUM");

            // Single requires exactly one result; Type 0 is success and UnitIDs names the unit
            // created.
            var result = (await vm.PerformNewUnitOperation(true)).Single();
            Assert.Equal(0, result.Type);
            Assert.Equal("DRNU0001", result.UnitIDs);
            Assert.Equal(0, (await vm.PrintLabels(result.UnitIDs, result.TrackingIDs)).Type);
            // Pushes the local unit to the server before the server is queried.
            Assert.True(await Stores.StorageUnitStore.SyncAsync());

            var unit = (await Stores.StorageUnitStore.GetStorageUnitsByUnit(false, "DRNU0001")).Single();
            Assert.Equal(("STORE1", "DRUM"), (unit.HZ_Zone, unit.HZ_UnitType));
            // The label is written to the file FilePrinter maps to the printer's MAC address, so
            // its text can be searched.
            Assert.Contains("PT \"UNIT DRNU0001\"", File.ReadAllText(FilePrinter.FileFor(vm.StorageUnitPrinter.HZ_MacAddress)));
            using (var client = new HttpClient())
            {
                // The server's table request carries the user's installation code as a header.
                client.DefaultRequestHeaders.Add("InstallationCode", Globals.user.HZ_InstallationCode);
                var rows = JArray.Parse(await client.GetStringAsync(TestSetup.ServerUrl + "tables/HZP_Storage_Units"));
                Assert.Contains(rows, r => (string)r["HZ_Unit"] == "DRNU0001" && (string)r["HZ_Zone"] == "STORE1");
            }
        }

        [Fact]
        public async Task UnknownUnitTypeIsRefusedAndNothingIsCreated()
        {
            var vm = await OpenAsync("DRNU0002", "NOSUCHTYPE");

            Assert.Null(vm.StorageUnitType);
            var result = (await vm.PerformNewUnitOperation(true)).Single();

            // The refusal comes back as the localized message rather than as an exception.
            Assert.Equal(Localize.GetString("Storage_Unit_Type_Required"), result.Message);
            Assert.Empty(await Stores.StorageUnitStore.GetStorageUnitsByUnit(false, "DRNU0002"));
        }
    }
}
