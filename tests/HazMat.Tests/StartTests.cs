using System.IO;
using System.Threading.Tasks;
using HazMat.Clients.UI;
using HazMat.DataObjects;
using HazMat.Utils.Helpers;
using Stubs.Platform;
using Xamarin.Forms;
using Xunit;
using static HazMat.Tests.TestSetup;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace HazMat.Tests
{
    /// <summary>
    /// The program as a user runs it: App with the host's services on the text screen, against
    /// the server replacement.
    /// </summary>
    public class StartTests
    {

        [Fact]
        public async Task SignInSyncsAndOpensTheMenuWithItsSubMenu()
        {
            // Entries: 2 user, 3 password; 5 signs in. A wrong password is refused first.
            string screen = await Screen("2 DEMO", "3 wrong", "5", "1", "3 demo123", "5", "28");

            Assert.Contains("Invalid User ID or Password", screen);
            Assert.Contains("[27] Force Refresh", screen);
            Assert.Contains("[28] Utilities", screen);
            int subMenu = screen.LastIndexOf("> 28");
            Assert.Contains("[3] Reprint Label", screen.Substring(subMenu));
            using (var db = DependencyService.Get<HazMatDLL.ISQLite>().GetConnection())
                Assert.Equal("ACCUM1", db.ExecuteScalar<string>("SELECT HZ_Zone FROM HZP_Zone WHERE HZ_Zone = ?", "ACCUM1"));
        }

        [Fact]
        public async Task SiteAndZoneSetWithRememberAreKeptForTheUser()
        {
            // 2 opens Set Site and Zone: 7 is the zone, 8 Remember, 1 Done; then sign out from
            // Options and in again, and open the page once more.
            string screen = await Screen("2 DEMO", "3 demo123", "5", "2", "7 STORE1", "8", "1", "1", "1", "3", "3 demo123", "5", "2", "7 ACCUM1", "8", "1", "1");

            int reopened = screen.IndexOf("== Set Site and Zone ==", screen.LastIndexOf("> 5"));
            Assert.Contains("User Zone has been updated", screen);
            Assert.Contains("[7] Entry: Central waste store - STORE1", screen.Substring(reopened));
        }
    }
}
