/*
 * Tests drive RemoveShipmentViewModel directly rather than through the screen. Page starts the
 * shared run, pulls shipping IDs, storage units, tracking IDs and waste master rows, selects
 * shipment SH000003 and filters its units by the typed ID. One test switches a unit off, moves it,
 * and checks the local store, the server after both syncs, and the shipment's documentation flag.
 * The other test checks the flags that filtering sets for a unit off the shipment and for an
 * unknown unit.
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
    /// <summary>Remove from shipment (HZ1041) through its view model, as its pages call it.</summary>
    public class RemoveShipmentTests
    {
        /// <summary>The view model as the pages leave it: shipment SH000003 chosen, a unit typed in by its ID.</summary>
        static async Task<RemoveShipmentViewModel> Page(string unit)
        {
            // StartAsync hands back the same Lazy task on every call, so the server and sign-in
            // are set up once per run however many tests call Page.
            await TestSetup.StartAsync();
            ViewModelBase.Init();
            await Stores.ShippingIDsStore.GetItemsAsync(true);
            await Stores.StorageUnitStore.GetItemsAsync(true);
            await Stores.TrackingidStore.GetItemsAsync(true);
            await Stores.WasteMasterStore.GetItemsAsync(true);
            // Null and an empty list mean no page and no applet parameters.
            var vm = new RemoveShipmentViewModel(null, new List<HZP_MobileMenusAppletDetails>());
            // The filter below works within the chosen shipment, so the test stops here if
            // SH000003 is not found.
            Assert.True(await vm.setShippingIDByString("SH000003"));
            vm.FilterBy = 1;
            vm.Filter = unit;
            await vm.ExecuteFilterStorageUnitsAsync();
            return vm;
        }

        [Fact]
        public async Task DrumSwitchedOffIsTakenOffTheShipment()
        {
            var vm = await Page("DR000106");
            // The units switched off are the ones taken off the shipment.
            Assert.Single(vm.StorageUnits).IsMoving = false;
            // MoveUnits acts on ShipmentUnits, which keeps only the units with IsMoving false;
            // here that is just DR000106.
            vm.ShipmentUnits = vm.StorageUnits.Where(u => !u.IsMoving).ToList();

            Msg_Action done = Assert.Single(await vm.MoveUnits());
            Assert.Equal("All Units Moved Successfully", done.Message);
            Assert.Equal((int)Msg_Action_Types.OK, done.Type);

            // Read locally before any sync, so this shows MoveUnits itself cleared the unit's
            // shipping ID.
            Assert.Null((await Stores.StorageUnitStore.GetStorageUnitsByUnit(false, "DR000106")).Single().HZ_Shippingid);
            Assert.True(await Stores.StorageUnitStore.SyncAsync());
            Assert.True(await Stores.TrackingidStore.SyncAsync());
            // The server rows are only checked after both stores have synced, so these prove the
            // push reached the server.
            Assert.Null((string)(await ServerRows("HZP_Storage_Units")).Single(r => (string)r["HZ_Unit"] == "DR000106")["HZ_Shippingid"]);
            Assert.Null((string)(await ServerRows("HZP_TrackingID")).Single(r => (string)r["HZ_Trackingid"] == "00106")["HZ_Shippingid"]);
            // SH000003's documents were printed, so they no longer match the shipment.
            Assert.Equal("Y", (await Stores.ShippingIDsStore.GetShipingIDByString("SH000003")).Single().HZ_DocumentationInvalid);
        }

        [Fact]
        public async Task AUnitOffTheShipmentAndAnUnknownUnitAreFlaggedAndNotListed()
        {
            var vm = await Page("DR000102");
            Assert.False(vm.UnitBelongsToThisShipment);
            Assert.Empty(vm.StorageUnits);

            // Page builds a fresh view model; the shared start does not run again.
            vm = await Page("XX999");
            // An unknown unit leaves UnitBelongsToThisShipment true and sets NoSessionsFound
            // instead.
            Assert.True(vm.UnitBelongsToThisShipment);
            Assert.True(vm.NoSessionsFound);
            Assert.Empty(vm.StorageUnits);
        }
    }
}
