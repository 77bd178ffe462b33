using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using HazMat.Clients.Portable;
using HazMat.DataObjects;
using HazMat.DataObjects.HelperObjects;
using HazMat.DataStore.Abstractions;
using Xamarin.Forms;
using Xunit;

namespace HazMat.Tests
{
    /// <summary>Split (HZ1014) on units of the test's own (see JobScreen).</summary>
    public class SplitTests
    {
        [Fact]
        public async Task SplitMovesPartOfTheWasteIntoTheTargetAndPrintsItsLabel()
        {
            await JobScreen.AddUnitAsync("SPL00001", ("0S001", 40));
            await JobScreen.AddUnitAsync("SPL00002");

            // 7 opens Split Unit: 2 is the source, 3 the target; on the Weight tab 7 is the
            // quantity (the applet's SPLITUOM gives KG); Done, Ok.
            string screen = await JobScreen.Run("7", "2 SPL00001", "3 SPL00002", "t 4", "7 10", "1", "1");

            Assert.Contains("Split Successfully", screen);
            using (var db = DependencyService.Get<HazMatDLL.ISQLite>().GetConnection())
            {
                Assert.Equal(30, db.ExecuteScalar<double>("SELECT HZ_Qty FROM HZP_TrackingID WHERE HZ_Trackingid = ?", "0S001"));
                Assert.Equal(10, db.ExecuteScalar<double>("SELECT HZ_Qty FROM HZP_TrackingID WHERE HZ_Unit = ? AND HZ_SplitFrom = ?", "SPL00002", "0S001"));
            }
            string newItem = null;
            for (int i = 0; i < 100 && newItem == null; i++)
            {
                await Task.Delay(100);
                newItem = (string)(await JobScreen.ServerRowsAsync("HZP_TrackingID")).FirstOrDefault(r => (string)r["HZ_Unit"] == "SPL00002")?["HZ_SplitFrom"];
            }
            Assert.Equal("0S001", newItem);
            Assert.Contains("UNIT SPL00002", File.ReadAllText(HazMat.Host.FilePrinter.FileFor("00:06:66:00:51:8F")));
        }

        [Fact]
        public async Task AScaleChosenWhileEstimatingSplitsTheWeightItReads()
        {
            await JobScreen.AddUnitAsync("SPL00021", ("0S021", 40));
            await JobScreen.AddUnitAsync("SPL00022");

            // On the Weight tab 3 is Estimate; choosing scale SC01 (4) goes back to weight, 4 reads
            // it (the scale's reading typed: 1 10); Done, Ok.
            string screen = await JobScreen.Run("7", "2 SPL00021", "3 SPL00022", "t 4", "3", "4 =SC01", "4", "1 10", "1", "1");

            Assert.Contains("Split Successfully", screen);
            using (var db = DependencyService.Get<HazMatDLL.ISQLite>().GetConnection())
                Assert.Equal(30, db.ExecuteScalar<double>("SELECT HZ_Qty FROM HZP_TrackingID WHERE HZ_Trackingid = ?", "0S021"));
        }

        [Fact]
        public async Task AQuantityInAUnitOfMeasureWithoutConversionIsRefusedAndNothingChanges()
        {
            await JobScreen.AddUnitAsync("SPL00011", ("0S011", 40));
            await JobScreen.AddUnitAsync("SPL00012");
            await JobScreen.Run();
            IStoreManager stores = DependencyService.Get<IStoreManager>();
            await stores.StorageUnitStore.SyncAsync();
            await stores.TrackingidStore.SyncAsync();

            // As the pages set it: source and target entered, the quantity in gallons (W001 is
            // kept in KG and no KG to GAL conversion is defined).
            var vm = new SplitViewModel(null, new List<HZP_MobileMenusAppletDetails>());
            await vm.setFromStorageUnitByString("SPL00011");
            await vm.setToStorageUnitByString("SPL00012");
            await vm.setUOMByString("GAL");
            vm.WasteQty = 10;
            List<Msg_Action> messages = await vm.SplitWaste();

            Assert.Contains("No conversion has been defined in order to convert the UOM (KG) to the UOM (GAL).", Assert.Single(messages).Message);
            using (var db = DependencyService.Get<HazMatDLL.ISQLite>().GetConnection())
            {
                Assert.Equal(40, db.ExecuteScalar<double>("SELECT HZ_Qty FROM HZP_TrackingID WHERE HZ_Trackingid = ?", "0S011"));
                Assert.Equal(0, db.ExecuteScalar<int>("SELECT COUNT(*) FROM HZP_TrackingID WHERE HZ_Unit = ?", "SPL00012"));
            }
        }
    }
}
