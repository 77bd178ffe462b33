/*
 * Runs add to batch on the text screen. After signing in, it opens the applet, tries an unknown
 * unit and then DR000606, and confirms. It checks the screen text and the local lot numbers of the
 * unit and its tracked item. It then reads the server tables until the push shows the same values.
 */
using System.Linq;
using System.Threading.Tasks;
using Xamarin.Forms;
using Xunit;
using static HazMat.Tests.TestSetup;

namespace HazMat.Tests
{
    /// <summary>
    /// Add to batch (ADDTOBATCH) on the text screen: the seed's drum DR000606 (tracked item 00606)
    /// added to the empty batch BATCH2-1.
    /// </summary>
    public class AddToBatchTests
    {
        /// <summary>
        /// These sign-in lines come before the applet's lines in each run.
        /// </summary>
        static readonly string[] SignIn = { "2 DEMO", "3 demo123", "5", "r" };

        [Fact]
        public async Task ScannedUnitIsAddedToTheBatchAndAnUnknownOneIsNot()
        {
            // 26 opens the applet: 2 the batch, 3 an unknown unit (Ok), 3 DR000606, 1 Done, Yes, Ok.
            string screen = await Screen(SignIn.Concat(new[] { "26", "2 =BATCH2-1", "3 NOSUCH", "1", "3 DR000606", "1", "1", "1" }).ToArray());

            // This message shows the unknown unit was refused before the real one was scanned.
            Assert.Contains("Container not known to HazMat", screen);
            Assert.Contains("These 1 Containers will be assigned to Batch Drums for landfill (1) BATCH2-1", screen);
            Assert.Contains("Operation completed", screen);
            using (var db = DependencyService.Get<HazMatDLL.ISQLite>().GetConnection())
            {
                Assert.Equal("BATCH2-1", db.ExecuteScalar<string>("SELECT HZ_LotNumber FROM HZP_Storage_Units WHERE HZ_Unit = ?", "DR000606"));
                Assert.Equal("BATCH2-1", db.ExecuteScalar<string>("SELECT HZ_LotNumber FROM HZP_TrackingID WHERE HZ_Trackingid = ?", "00606"));
            }
            // The predicate names the state the server should reach. The assert then requires
            // DR000606 to be the only unit in BATCH2-1, which holds because the batch starts
            // empty.
            var units = await DisposeTests.ServerRowsWhen("HZP_Storage_Units", rows => rows.Any(r => (string)r["HZ_Unit"] == "DR000606" && (string)r["HZ_LotNumber"] == "BATCH2-1"));
            Assert.Equal(new[] { "DR000606" }, units.Where(r => (string)r["HZ_LotNumber"] == "BATCH2-1").Select(r => (string)r["HZ_Unit"]));
            var items = await DisposeTests.ServerRowsWhen("HZP_TrackingID", rows => rows.Any(r => (string)r["HZ_Trackingid"] == "00606" && (string)r["HZ_LotNumber"] == "BATCH2-1"));
            // The tracked item of DR000606 must carry the batch too, and not only the unit.
            Assert.Contains(items, r => (string)r["HZ_Trackingid"] == "00606" && (string)r["HZ_LotNumber"] == "BATCH2-1");
        }
    }
}
