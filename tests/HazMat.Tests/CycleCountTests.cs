using System;
using System.Linq;
using System.Threading.Tasks;
using HazMat.Utils.Helpers;
using Newtonsoft.Json.Linq;
using Xamarin.Forms;
using Xunit;
using static HazMat.Tests.TestSetup;

namespace HazMat.Tests
{
    /// <summary>
    /// Cycle count (CYCLECOUNT) as a user runs it on the text screen, against the server
    /// replacement: the seed's zone CC1 holds DR000701 and DR000702; DR000703 stands in STORE1.
    /// </summary>
    public class CycleCountTests
    {
        /// <summary>The server's rows of the table once one matches, or after ten seconds.</summary>
        internal static async Task<JArray> ServerRowsOnce(string table, Func<JToken, bool> match)
        {
            JArray rows = await ServerRows(table);
            for (int i = 0; i < 100 && !rows.Any(match); i++)
            {
                await Task.Delay(100);
                rows = await ServerRows(table);
            }
            return rows;
        }

        static int LocalDetails(string unit)
        {
            using (var db = DependencyService.Get<HazMatDLL.ISQLite>().GetConnection())
                return db.ExecuteScalar<int>("SELECT COUNT(*) FROM HZP_CycleCountDetail WHERE HZ_Unit = ? AND HZ_Zone = ?", unit, "CC1");
        }

        [Fact]
        public async Task UnitsCountedInTheZoneAreSavedAndPushed()
        {
            // 18 opens Cycle Count: 2 picks the zone (1 starts or resumes its count), 5 takes a
            // unit (DR000703's zone mismatch is acknowledged with 1), toolbar 1 is Done.
            string screen = await Screen("2 DEMO", "3 demo123", "5", "r", "18", "2 =CC1", "1", "5 DR000701", "5 DR000703", "1", "1");

            Assert.Contains("Containers Counted 2", screen);
            Assert.Contains("Container's Zone:" + Environment.NewLine + "STORE1 (Central waste store)", screen);
            Assert.Equal(1, LocalDetails("DR000701"));
            Assert.Equal(1, LocalDetails("DR000703"));
            JArray details = await ServerRowsOnce("HZP_CycleCountDetail", r => (string)r["HZ_Unit"] == "DR000703");
            Assert.Contains(details, r => (string)r["HZ_Unit"] == "DR000701" && (string)r["HZ_Zone"] == "CC1" && (string)r["HZ_PrevZone"] == "CC1");
            Assert.Contains(details, r => (string)r["HZ_Unit"] == "DR000703" && (string)r["HZ_Zone"] == "CC1" && (string)r["HZ_PrevZone"] == "STORE1");
            string countID = (string)details.First(r => (string)r["HZ_Unit"] == "DR000701")["HZ_CycleCountID"];
            Assert.Contains(await ServerRows("HZP_CycleCountHeader"), r => (string)r["HZ_CycleCountID"] == countID && (string)r["HZ_Zone"] == "CC1" && (string)r["HZ_StartUserID"] == "DEMO");
        }

        [Fact]
        public async Task ShippedOrDisposedUnitIsCountedOnlyWhenTheUserSaysYes()
        {
            // DR000704 was shipped (2 answers No), DR000705 disposed (1 answers Yes).
            string screen = await Screen("2 DEMO", "3 demo123", "5", "r", "18", "2 =CC1", "1", "5 DR000704", "2", "5 DR000705", "1", "1");

            Assert.Contains("having been Shipped on (10 Jan 25)", screen);
            Assert.Contains("having been Disposed on (03 Feb 25)", screen);
            Assert.Contains("Containers Counted 1", screen);
            Assert.Equal(0, LocalDetails("DR000704"));
            Assert.Equal(1, LocalDetails("DR000705"));
        }

        [Fact]
        public async Task UnknownUnitIsNotCounted()
        {
            string screen = await Screen("2 DEMO", "3 demo123", "5", "r", "18", "2 =CC1", "1", "5 DR000799", "1", "1");

            Assert.Contains("Unit does not exist", screen);
            Assert.Contains("No Inventory Found For Container DR000799", screen);
            Assert.Equal(0, LocalDetails("DR000799"));
            Assert.DoesNotContain(await ServerRows("HZP_CycleCountDetail"), r => (string)r["HZ_Unit"] == "DR000799");
        }
    }
}
