/*
 * Runs assign disposal route by batch on the text screen. Local reads one string from the local
 * tables, using a connection for each query. The first test gives the batch Landfill and checks
 * both units and their tracked items, locally and on the server. The second test presses Done with
 * nothing chosen, then with only the batch, and checks that the route stays as it was.
 */
using System.Linq;
using System.Threading.Tasks;
using Xamarin.Forms;
using Xunit;
using static HazMat.Tests.TestSetup;

namespace HazMat.Tests
{
    /// <summary>
    /// Assign disposal route by batch (SETDISPOSALROUTE) on the text screen: the seed's batch
    /// BATCH1-1 holds DR000601 and DR000602 (tracked items 00601, 00602); the routes are INCIN
    /// (Incineration) and LANDF (Landfill).
    /// </summary>
    public class AssignDisposalRouteByBatchTests
    {
        static readonly string[] SignIn = { "2 DEMO", "3 demo123", "5", "r" };

        /// <summary>
        /// The connection is disposed after the single scalar read.
        /// </summary>
        static string Local(string sql, string id)
        {
            using (var db = DependencyService.Get<HazMatDLL.ISQLite>().GetConnection())
                return db.ExecuteScalar<string>(sql, id);
        }

        [Fact]
        public async Task EveryUnitOfTheBatchAndItsItemsGetTheRoute()
        {
            // 19 opens the applet: 2 the batch, 3 the route, 1 Done, Yes, Ok.
            string screen = await Screen(SignIn.Concat(new[] { "19", "2 =BATCH1-1", "3 =Landfill", "1", "1", "1" }).ToArray());

            // "2 Containers" shows that both units of the batch were picked up before the route
            // was set.
            Assert.Contains("2 Containers belong to Batch Solvent drums for incineration (1) BATCH1-1", screen);
            Assert.Contains("Operation completed", screen);
            // Each unit is paired with its tracked item, since both tables must carry the new
            // route.
            foreach (var (unit, item) in new[] { ("DR000601", "00601"), ("DR000602", "00602") })
            {
                // Landfill is chosen on the screen, and its route id LANDF is what is stored.
                Assert.Equal("LANDF", Local("SELECT HZ_DisposalRouteid FROM HZP_Storage_Units WHERE HZ_Unit = ?", unit));
                Assert.Equal("LANDF", Local("SELECT HZ_DisposalRouteid FROM HZP_TrackingID WHERE HZ_Trackingid = ?", item));
            }
            // The wait asks for a count of two, so a push that has reached only one unit does not
            // satisfy it.
            var units = await DisposeTests.ServerRowsWhen("HZP_Storage_Units", rows => rows.Count(r => (string)r["HZ_LotNumber"] == "BATCH1-1" && (string)r["HZ_DisposalRouteid"] == "LANDF") == 2);
            Assert.Equal(2, units.Count(r => (string)r["HZ_LotNumber"] == "BATCH1-1" && (string)r["HZ_DisposalRouteid"] == "LANDF"));
            // The tracked items are checked in the same way, through their lot number.
            var items = await DisposeTests.ServerRowsWhen("HZP_TrackingID", rows => rows.Count(r => (string)r["HZ_LotNumber"] == "BATCH1-1" && (string)r["HZ_DisposalRouteid"] == "LANDF") == 2);
            Assert.Equal(2, items.Count(r => (string)r["HZ_LotNumber"] == "BATCH1-1" && (string)r["HZ_DisposalRouteid"] == "LANDF"));
        }

        [Fact]
        public async Task NoBatchOrNoRouteChangesNothing()
        {
            // The setup is started first so the server can be read before the screen runs.
            await TestSetup.StartAsync();
            // The route from the start is taken from the server and compared with the local value
            // afterwards.
            string before = (string)(await ServerRows("HZP_Storage_Units")).First(r => (string)r["HZ_Unit"] == "DR000601")["HZ_DisposalRouteid"];

            // Done with nothing chosen, then with the batch but no route.
            string screen = await Screen(SignIn.Concat(new[] { "19", "1", "1", "2 =BATCH1-1", "1", "1" }).ToArray());

            Assert.Contains("You must select Batch", screen);
            Assert.Contains("You must select Disposal Route", screen);
            // Without "Operation completed", neither Done went ahead.
            Assert.DoesNotContain("Operation completed", screen);
            // The local route of DR000601 is unchanged after both refusals.
            Assert.Equal(before, Local("SELECT HZ_DisposalRouteid FROM HZP_Storage_Units WHERE HZ_Unit = ?", "DR000601"));
        }
    }
}
