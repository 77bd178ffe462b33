/*
 * Drives intersite waste acceptance through its view model in the order its page calls it. The
 * stores are loaded and a record-key range is registered under a test device ID. The test then
 * identifies a shipped drum, changes its waste, quantity and target zone, and accepts it. Finally
 * it checks the storage unit, its tracked items, the session counters and the archived history
 * row. The global user's device ID is swapped only for the run and put back in the finally block,
 * so later tests see it unchanged.
 */
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using HazMat.Clients.Portable;
using HazMat.DataObjects;
using HazMat.DataStore.Abstractions;
using HazMat.Utils.Helpers;
using Xamarin.Forms;
using Xunit;
using static HazMat.Tests.TestSetup;

namespace HazMat.Tests
{
    /// <summary>Intersite waste acceptance (INTERSITE_ACCEPTANCE) through its view model, as its page calls it.</summary>
    public class IntersiteWasteAcceptanceTests
    {
        [Fact]
        public async Task DrumIsReclassifiedQuantifiedAndAcceptedIntoTheZone()
        {
            await TestSetup.StartAsync();
            ViewModelBase.Init();
            // Each store the view model reads is filled before the view model is built, so its
            // lookups find the seed's rows.
            await Stores.StorageUnitStore.GetItemsAsync(true);
            await Stores.TrackingidStore.GetItemsAsync(true);
            await Stores.ShippingIDsStore.GetItemsAsync(true);
            await Stores.ZoneStore.GetItemsAsync(true);
            await Stores.WasteMasterStore.GetItemsAsync(true);
            await Stores.UOMTypeStore.GetItemsAsync(true);
            await Stores.UOMStore.GetItemsAsync(true);
            await Stores.SysParamStore.GetItemsAsync(true);
            // The real device ID is kept so it can be restored however the test ends.
            string device = Globals.user.HZ_DeviceID;
            Globals.user.HZ_DeviceID = "INTERSITETESTS";
            // Registers a RecordKeyID range from I0000 to IZZZZ under the device ID set just
            // above, so any record key taken during acceptance comes from this range.
            await Stores.Client_NextIDsStore.InsertAsync(new HZP_Client_NextIDs { HZ_InstallationCode = "DEMO01", HZ_Client = "INTERSITETESTS", HZ_Seq = 1, HZ_NextIDType = "RecordKeyID", HZ_NextID = "I0000", HZ_LastID = "IZZZZ" });
            try
            {
                // The page's constructor, then the unit typed in (Changed_UnitID) and Accept.
                var vm = new IntersiteWasteAcceptanceViewModel(null, new List<HZP_MobileMenusAppletDetails>());
                await vm.setTargetZoneByString("ACCUM1");
                vm.PopulateShipments();
                vm.PopulateWasteProfiles();
                vm.PopulateUOMs();
                // The Populate calls are not awaited, so this polls up to 50 times at 100 ms
                // (about five seconds) until all three lists have rows; on timeout the test goes
                // on and later asserts fail.
                for (int i = 0; i < 50 && (vm.Shipments.Count == 0 || vm.WasteProfiles.Count == 0 || vm.UOMs.Count == 0); i++)
                    await Task.Delay(100);

                // These steps follow the page's Changed_UnitID: find the unit, find its shipment
                // from the drum's shipping ID, take waste and UOM from its last waste, and compute
                // its current weight before the drum is added to the list.
                Assert.True(await vm.setUnitByUnitID("DR000301"));
                Assert.True(await vm.setShipmentByContainersShippingID("DR000301"));
                await vm.setWasteAndUOMUsingContainersLastWaste();
                await vm.calculateCurrentWeightVolumeInContainer();
                vm.currentShipmentObject = vm.shipmentObject;
                await vm.addContainerToListOfContainers();
                // 70 and W001 are the drum's quantity and waste as shipped, before anything is
                // changed.
                Assert.Equal(70m, vm.newWeightVolume);
                Assert.Equal("W001", vm.newWasteProfileObject.HZ_Waste);

                // Accept then uses STORE1, waste W003 and 65 in place of the shipped values.
                Assert.True(await vm.setTargetZoneByString("STORE1"));
                vm.newWasteProfileObject = vm.WasteProfiles.Single(w => w.HZ_Waste == "W003");
                vm.newWeightVolume = 65;
                // Precondition for acceptance: all waste in the unit must convert into the chosen
                // UOM.
                Assert.True(HazMatDLL.cUnit.AllWasteInUnitCanBeConvertedIntoSpecifiedUOM(vm.unitObject.HZ_Unit, vm.newUOMObject.HZ_UOM).IsValid());

                // A null result means acceptSpecifiedUnits returned no message, which the test
                // takes as success.
                Assert.Null(await vm.acceptSpecifiedUnits());

                var unit = (await Stores.StorageUnitStore.GetStorageUnitsByUnit(false, "DR000301")).Single();
                // The unit now sits at SITE1 in STORE1 under W003, and its shipping ID is cleared.
                Assert.Equal(("SITE1", "STORE1", "W003"), (unit.HZ_Site, unit.HZ_Zone, unit.HZ_LastWaste));
                Assert.Null(unit.HZ_Shippingid);
                var items = await Stores.TrackingidStore.GetTrackingidsForStorageUnit("DR000301");
                // The tracked items together hold the new 65, and each keeps SITE2 as its previous
                // site.
                Assert.Equal(65m, items.Sum(t => t.HZ_Qty));
                Assert.All(items, t => Assert.Equal(("W003", "SITE2", (string)null), (t.HZ_Waste, t.HZ_PreviousSite, t.HZ_Shippingid)));
                Assert.Contains("DR000301", vm.listContainersAcceptedThisSession);
                Assert.Equal(1, vm.NumberOfContainersOnShipment);
                // The unit was archived as shipped, at the shipping site, before it was changed.
                using (var db = DependencyService.Get<HazMatDLL.ISQLite>().GetConnection())
                    Assert.Equal("SITE2", db.ExecuteScalar<string>("SELECT HZ_Site FROM HZP_Storage_Unit_History WHERE HZ_Unit = ?", "DR000301"));
            }
            finally
            {
                // Restores the device ID saved before the test.
                Globals.user.HZ_DeviceID = device;
            }
        }
    }
}
