using System;
using System.Threading.Tasks;
using HazMat.Utils.Helpers;
using Xamarin.Forms;
using Xunit;
using static HazMat.Tests.TestSetup;

namespace HazMat.Tests
{
    /// <summary>
    /// Move and weigh (MOVE_AND_WEIGH) as a user runs it on the text screen, against the server
    /// replacement: the seed's unit DR000402 (80 kg of W002) weighed on the seed's scale SC02,
    /// which reads pounds.
    /// </summary>
    public class MoveAndWeighTests
    {
        [Fact]
        public async Task UnitWeighedInPoundsIsMovedWithItsWeightInKilograms()
        {
            // 24 opens Move and Weigh: 2 is the target zone, 3 the unit, 4 the scale, 5 Get
            // Weight (the scale reads 200 lb), 9 Confirm Container, tab 2 the list, 1 Done.
            string screen = await Screen("2 DEMO", "3 demo123", "5", "r", "24", "2 STORE1", "3 DR000402", "4 SC02", "5", "1 200", "9", "t 2", "1", "1", "1");

            Assert.Contains("DR000402 - 90.72 kg", screen);
            Assert.Contains("Operation completed", screen);
            using (var db = DependencyService.Get<HazMatDLL.ISQLite>().GetConnection())
            {
                Assert.Equal("STORE1", db.ExecuteScalar<string>("SELECT HZ_Zone FROM HZP_Storage_Units WHERE HZ_Unit = ?", "DR000402"));
                Assert.Equal(90.72, db.ExecuteScalar<double>("SELECT HZ_Qty FROM HZP_TrackingID WHERE HZ_Trackingid = ?", "00402"), 2);
            }
            Assert.Contains(await ServerRows("HZP_TrackingID"), r => (string)r["HZ_Trackingid"] == "00402" && Math.Round((double)r["HZ_Qty"], 2) == 90.72 && (string)r["HZ_UOM"] == "KG");
            Assert.Contains(await ServerRows("HZP_Storage_Units"), r => (string)r["HZ_Unit"] == "DR000402" && (string)r["HZ_Zone"] == "STORE1");
        }

        [Fact]
        public async Task UnknownContainerIsRefusedAndNothingIsMoved()
        {
            // An unknown container, then Done with no container listed.
            string screen = await Screen("2 DEMO", "3 demo123", "5", "r", "24", "2 STORE1", "3 NOSUCH", "1", "1", "1");

            Assert.Contains("Container not known to HazMat", screen);
            Assert.Contains("At Least One Storage Unit is Required", screen);
            Assert.DoesNotContain("Operation completed", screen);
        }
    }
}
