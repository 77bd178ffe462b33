using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net.Http;
using System.Text;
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

namespace HazMat.Tests
{
    /// <summary>
    /// Combine (HZ1008) as a user runs it: App on the text screen against the server replacement,
    /// on units of the test's own that the server holds before the user signs in.
    /// </summary>
    public class CombineTests
    {
        [Fact]
        public async Task CombineMovesTheSourceWasteIntoTheTargetAndPrintsItsLabel()
        {
            await JobScreen.AddUnitAsync("CMB00001", ("0C001", 30));
            await JobScreen.AddUnitAsync("CMB00002", ("0C002", 20));

            // 5 opens Combine Units: 5 is the source, 6 the target; Done, Yes, Ok.
            string screen = await JobScreen.Run("5", "5 CMB00001", "6 CMB00002", "1", "1", "1");

            Assert.Contains("Combine contents of Unit CMB00001 into Unit CMB00002", screen);
            Assert.Contains("Waste Combined Successfully", screen);
            Assert.Equal(new[] { "CMB00002", "CMB00002" }, JobScreen.LocalUnitsOf("0C001", "0C002"));
            Assert.Equal("CMB00002", await JobScreen.ServerUnitOfAsync("0C001", "CMB00002"));
            Assert.Contains("UNIT CMB00002", File.ReadAllText(HazMat.Host.FilePrinter.FileFor("00:06:66:00:51:8F")));
        }

        [Fact]
        public async Task AnUnknownTargetIsRefusedAndNothingMoves()
        {
            await JobScreen.AddUnitAsync("CMB00011", ("0C011", 10));

            string screen = await JobScreen.Run("5", "5 CMB00011", "6 NOSUCHUNIT", "1", "1");

            Assert.Contains("Combine Target Unit Not Specified", screen);
            Assert.Equal(new[] { "CMB00011" }, JobScreen.LocalUnitsOf("0C011"));
        }
    }

    /// <summary>
    /// The text screen for the jobs' tests: units with one tracked item each are put on the server
    /// replacement, the user signs in, runs the job from the menu; then the local and the server's
    /// rows are read.
    /// </summary>
    static class JobScreen
    {
        /// <summary>Signs in, then runs the given lines from the menu; gives what the screen showed.</summary>
        public static async Task<string> Run(params string[] lines)
        {
            return await TestSetup.Screen(new[] { "2 DEMO", "3 demo123", "5" }.Concat(lines).ToArray());
        }

        /// <summary>A drum in the user's zone holding tracked items of W001 (item id, kg).</summary>
        public static async Task AddUnitAsync(string unit, params (string id, double kg)[] items)
        {
            await TestSetup.StartAsync();
            await PostAsync("HZP_Storage_Units", new JObject
            {
                ["id"] = Guid.NewGuid().ToString().ToUpper(),
                ["HZ_InstallationCode"] = "DEMO01",
                ["HZ_Unit"] = unit,
                ["HZ_Site"] = "SITE1",
                ["HZ_Zone"] = "ACCUM1",
                ["HZ_UnitType"] = "DRUM",
                ["HZ_Tare"] = 15,
                ["HZ_TareUOM"] = "KG",
                ["HZ_CleaningNeeded"] = "N",
                ["HZ_Clean"] = "N",
                ["HZ_LastWaste"] = "W001",
                ["HZ_UnitStatus"] = "GOOD",
                ["HZ_EmptyUnit_YN"] = items.Length == 0 ? "Y" : "N",
                ["HZ_IsDestroyed_YN"] = "N",
                ["HZ_BottomlessUnit_YN"] = "N",
                ["HZ_DateTimeCreated"] = "2025-02-01T09:00:00"
            });
            foreach (var item in items)
            {
                await PostAsync("HZP_TrackingID", new JObject
                {
                    ["id"] = Guid.NewGuid().ToString().ToUpper(),
                    ["HZ_InstallationCode"] = "DEMO01",
                    ["HZ_Trackingid"] = item.id,
                    ["HZ_Qty"] = item.kg,
                    ["HZ_UOM"] = "KG",
                    ["HZ_OriginalQty"] = item.kg,
                    ["HZ_OriginalUOM"] = "KG",
                    ["HZ_OriginalDate"] = "2025-02-01T09:05:00",
                    ["HZ_SiteCreated"] = "SITE1",
                    ["HZ_ZoneCreated"] = "ACCUM1",
                    ["HZ_Waste"] = "W001",
                    ["HZ_Unit"] = unit,
                    ["HZ_LastUnit"] = unit,
                    ["HZ_LabSmallYorN"] = "N"
                });
            }
        }

        /// <summary>The local units of the tracked items, in the order asked.</summary>
        public static string[] LocalUnitsOf(params string[] trackingIds)
        {
            using (var db = DependencyService.Get<HazMatDLL.ISQLite>().GetConnection())
                return trackingIds.Select(t => db.ExecuteScalar<string>("SELECT HZ_Unit FROM HZP_TrackingID WHERE HZ_Trackingid = ?", t)).ToArray();
        }

        /// <summary>The server's unit of the tracked item, once it is the one expected (the push runs after the job).</summary>
        public static async Task<string> ServerUnitOfAsync(string trackingId, string expected)
        {
            string unit = null;
            for (int i = 0; i < 100 && unit != expected; i++)
            {
                if (i > 0)
                    await Task.Delay(100);
                unit = (string)(await ServerRowsAsync("HZP_TrackingID")).FirstOrDefault(r => (string)r["HZ_Trackingid"] == trackingId)?["HZ_Unit"];
            }
            return unit;
        }

        public static async Task<JArray> ServerRowsAsync(string table)
        {
            using (var client = new HttpClient())
            {
                client.DefaultRequestHeaders.Add("InstallationCode", "DEMO01");
                return JArray.Parse(await client.GetStringAsync(TestSetup.ServerUrl + "tables/" + table));
            }
        }

        public static async Task PostAsync(string table, JObject row)
        {
            using (var client = new HttpClient())
            {
                client.DefaultRequestHeaders.Add("InstallationCode", "DEMO01");
                (await client.PostAsync(TestSetup.ServerUrl + "tables/" + table, new StringContent(row.ToString(), Encoding.UTF8, "application/json"))).EnsureSuccessStatusCode();
            }
        }
    }
}
