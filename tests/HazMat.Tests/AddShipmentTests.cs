/*
 * Drives add to shipment through its view model, with no text screen. Page starts the setup, loads
 * the stores, builds the view model, chooses the shipment and lists its units. FindUnit runs the
 * unit filter, which fills StorageUnitsToAdd and NoSessionsFound. The first test moves a drum,
 * syncs, and checks the local list and the server rows. The second test checks that an unknown
 * unit is not found and that an empty drum is refused.
 */
using System.Collections.Generic;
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
    /// <summary>Add to shipment (HZ1040) through its view model, as its pages call it.</summary>
    public class AddShipmentTests
    {
        /// <summary>The view model as the pages leave it: the tables the menu syncs, the shipment chosen.</summary>
        static async Task<AddShipmentViewModel> Page(string shippingID)
        {
            await TestSetup.StartAsync();
            ViewModelBase.Init();
            // The stores are loaded before the view model is built. The tests later read
            // StorageUnitStore directly.
            await Stores.ShippingIDsStore.GetItemsAsync(true);
            await Stores.StorageUnitStore.GetItemsAsync(true);
            await Stores.TrackingidStore.GetItemsAsync(true);
            await Stores.WasteMasterStore.GetItemsAsync(true);
            await Stores.Storage_Unit_StatusStore.GetItemsAsync(true);
            await Stores.SysParamStore.GetItemsAsync(true);
            // The applet-detail list is empty, so no applet parameters reach the view model.
            var vm = new AddShipmentViewModel(null, new List<HZP_MobileMenusAppletDetails>());
            // This is true only when the shipment is found; otherwise the test stops here.
            Assert.True(await vm.setShippingIDByString(shippingID));
            await vm.ExecutePopulateStorageUnitsAsync();
            return vm;
        }

        /// <summary>A unit typed in by its ID, as the basic page's unit entry does.</summary>
        static async Task FindUnit(AddShipmentViewModel vm, string unit)
        {
            // The filter mode and text must both be set before the filter runs, which reads them.
            vm.FilterBy = 1;
            vm.Filter = unit;
            await vm.ExecuteFilterStorageUnitsAsync();
        }

        [Fact]
        public async Task DrumAndItsItemsAreAddedToTheShipment()
        {
            var vm = await Page("SH000002");
            await FindUnit(vm, "DR000107");
            // Only the units that the filter flagged IsMoving are handed to MoveUnits.
            vm.ShipmentUnits = vm.StorageUnitsToAdd.Where(u => u.IsMoving).ToList();

            // A move with no errors gives exactly one message, so Single also rules out any extra
            // warnings.
            Msg_Action done = Assert.Single(await vm.MoveUnits());
            Assert.Equal("Units Added to Shipment Successfully", done.Message);
            Assert.False(vm.thereWasAnErrorButatLeastOneTransactionWasSuccessful);

            // StorageUnitsOnShipment shows the drum only after the units are listed again.
            await vm.ExecutePopulateStorageUnitsAsync();
            Assert.Equal("DR000107", Assert.Single(vm.StorageUnitsOnShipment).HZ_Unit);

            // The unit and its tracked items sit in separate tables, so both stores are pushed
            // before the server is read.
            Assert.True(await Stores.StorageUnitStore.SyncAsync());
            Assert.True(await Stores.TrackingidStore.SyncAsync());
            Assert.Equal("SH000002", (string)(await ServerRows("HZP_Storage_Units")).Single(r => (string)r["HZ_Unit"] == "DR000107")["HZ_Shippingid"]);
            // Assert.All passes on an empty set, so this checks only the items of DR000107 that
            // the server holds.
            Assert.All((await ServerRows("HZP_TrackingID")).Where(r => (string)r["HZ_Unit"] == "DR000107"), r => Assert.Equal("SH000002", (string)r["HZ_Shippingid"]));
        }

        [Fact]
        public async Task AnUnknownUnitIsNotFoundAndAnEmptyDrumIsRefused()
        {
            var vm = await Page("SH000002");
            await FindUnit(vm, "XX999");
            Assert.True(vm.NoSessionsFound);
            Assert.Empty(vm.StorageUnitsToAdd);

            // Empty units are refused unless the applet's AllowEmptyUnits parameter says YES.
            await FindUnit(vm, "DR000108");
            vm.ShipmentUnits = vm.StorageUnitsToAdd.Where(u => u.IsMoving).ToList();
            List<Msg_Action> results = await vm.MoveUnits();

            // The first message is the error for DR000108 and the second is the summary, so
            // nothing was added.
            Assert.Equal(2, results.Count);
            Assert.Equal("DR000108", results[0].ErrorTargetID);
            Assert.Equal("Invalid Storage Unit Storage Unit DR000108 is empty.", results[0].Message);
            Assert.StartsWith("Some Units May not have been Added to Shipment", results[1].Message);
            // No shipping id is set locally on the refused drum.
            Assert.Null((await Stores.StorageUnitStore.GetStorageUnitsByUnit(false, "DR000108")).Single().HZ_Shippingid);
        }
    }
}
