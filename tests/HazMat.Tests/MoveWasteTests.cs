/*
 * Moves seed unit DR000401 to STORE1 on the text screen. Success is checked in the local zone
 * column, in the server's storage units and in a system history row. A second test feeds an
 * unknown unit and then a valid unit with no target zone. In that test the zone read from the
 * server before the run must be unchanged, both locally and on the server.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Net.Http;
using System.Threading;
using System.Threading.Tasks;
using HazMat.Clients.UI;
using HazMat.Clients.UI.Pages.HazMat;
using HazMat.DataObjects;
using HazMat.Utils.Helpers;
using Newtonsoft.Json.Linq;
using Stubs.Platform;
using Xamarin.Forms;
using Xunit;
using static HazMat.Tests.TestSetup;

namespace HazMat.Tests
{
    /// <summary>
    /// Move waste (HZ1006) as a user runs it on the text screen, against the server replacement:
    /// the seed's unit DR000401 in ACCUM1.
    /// </summary>
    public class MoveWasteTests
    {


        /// <summary>
        /// Reads the unit's zone from local SQLite, using a fresh connection that is disposed after
        /// the single query.
        /// </summary>
        static string ZoneOf(string unit)
        {
            using (var db = DependencyService.Get<HazMatDLL.ISQLite>().GetConnection())
                return db.ExecuteScalar<string>("SELECT HZ_Zone FROM HZP_Storage_Units WHERE HZ_Unit = ?", unit);
        }

        /// <summary>
        /// First throws when the unit has no server row, so a missing unit fails the test rather
        /// than yielding null.
        /// </summary>
        static string ServerZoneOf(JArray units, string unit)
        {
            return (string)units.First(r => (string)r["HZ_Unit"] == unit)["HZ_Zone"];
        }

        [Fact]
        public async Task ScannedUnitMovesToTheTargetZone()
        {
            // 4 opens Move Waste: 3 is the Unit mode, 5 the unit, 6 the target zone, 1 Done.
            string screen = await Screen("2 DEMO", "3 demo123", "5", "r", "4", "3", "5 DR000401", "6 STORE1", "1", "1", "1");

            Assert.Contains("Units Being Moved 1", screen);
            Assert.Contains("Move 1 Unit to Zone Central waste store", screen);
            Assert.Contains("All Containers moved successfully", screen);
            Assert.Equal("STORE1", ZoneOf("DR000401"));
            Assert.Contains(await ServerRows("HZP_Storage_Units"), r => (string)r["HZ_Unit"] == "DR000401" && (string)r["HZ_Zone"] == "STORE1");
            Assert.Contains(await ServerRows("HZP_System_History"), r => (string)r["HZ_InUnit"] == "DR000401" && (string)r["HZ_TargetObject"] == "STORE1");
        }

        [Fact]
        public async Task UnknownUnitOrNoTargetZoneMovesNothing()
        {
            // The server is started before its rows are read, and the starting zone is taken from
            // it rather than hard-coded.
            await TestSetup.StartAsync();
            string zoneBefore = ServerZoneOf(await ServerRows("HZP_Storage_Units"), "DR000401");

            // An unknown unit, then DR000401 with no target zone, then Done.
            string screen = await Screen("2 DEMO", "3 demo123", "5", "r", "4", "3", "5 NOSUCH", "1", "5 DR000401", "1", "1");

            Assert.Contains("Unit does not exist", screen);
            // Only DR000401 is counted, so the unknown unit was not added to the list.
            Assert.Contains("Units Being Moved 1", screen);
            Assert.Contains("Target Zone Required", screen);
            Assert.DoesNotContain("moved successfully", screen);
            // Both local and server zones must equal the zone read before the run.
            Assert.Equal(zoneBefore, ZoneOf("DR000401"));
            Assert.Equal(zoneBefore, ServerZoneOf(await ServerRows("HZP_Storage_Units"), "DR000401"));
        }
    }
}
