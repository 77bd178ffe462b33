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
    /// Dispose (DISPOSE) in both forms on the text screen, against the server replacement: MAIN
    /// "Dispose" opens the tabbed pages, Utilities "Dispose (basic)" the basic page, which
    /// disposes into the disposal bay DISP1 that its parameters name. The seed's drums
    /// DR000603 and DR000605 hold the tracked items 00603 and 00605.
    /// </summary>
    public class DisposeTests
    {
        static readonly string[] SignIn = { "2 DEMO", "3 demo123", "5", "r" };

        /// <summary>The table's rows on the server once the condition holds (the push runs after the page's alerts).</summary>
        internal static async Task<JArray> ServerRowsWhen(string table, Func<JArray, bool> condition)
        {
            JArray rows = await ServerRows(table);
            for (int i = 0; i < 100 && !condition(rows); i++)
            {
                await Task.Delay(100);
                rows = await ServerRows(table);
            }
            return rows;
        }

        static string Local(string sql, string unit)
        {
            using (var db = DependencyService.Get<HazMatDLL.ISQLite>().GetConnection())
                return db.ExecuteScalar<string>(sql, unit);
        }

        static bool Disposed(JArray units, string unit) =>
            units.Any(r => (string)r["HZ_Unit"] == unit && (string)r["HZ_Zone"] == "DISP1" && !string.IsNullOrEmpty((string)r["HZ_Dispositionid"]));

        [Fact]
        public async Task UnitsAreDisposedIntoTheDisposalZoneInBothForms()
        {
            // Tabbed: 20 Dispose, 6 the disposal zone, 5 the unit, tab 2 lists it, 1 Done, Yes, Ok.
            string tabbed = await Screen(SignIn.Concat(new[] { "20", "6 =Disposal", "5 DR000603", "t 2", "1", "1", "1" }).ToArray());
            // Basic: 28 Utilities, 7 Dispose (basic), 4 the unit, Yes, Ok.
            string basic = await Screen(SignIn.Concat(new[] { "28", "7", "4 DR000605", "1", "1" }).ToArray());

            foreach (string screen in new[] { tabbed, basic })
            {
                Assert.Contains("Dispose 1 Unit in Zone Disposal bay", screen);
                Assert.Contains("The waste(s) in the Unit(s) have been disposed.", screen);
            }
            foreach (string unit in new[] { "DR000603", "DR000605" })
            {
                Assert.Equal("DISP1", Local("SELECT HZ_Zone FROM HZP_Storage_Units WHERE HZ_Unit = ?", unit));
                Assert.Null(Local("SELECT HZ_Trackingid FROM HZP_TrackingID WHERE HZ_Unit = ?", unit));
                Assert.NotNull(Local("SELECT HZ_Dispositionid FROM HZP_TrackingID_History WHERE HZ_Unit = ?", unit));
            }
            var units = await ServerRowsWhen("HZP_Storage_Units", rows => Disposed(rows, "DR000603") && Disposed(rows, "DR000605"));
            Assert.True(Disposed(units, "DR000603") && Disposed(units, "DR000605"));
            var dispositions = units.Where(r => ((string)r["HZ_Unit"]).StartsWith("DR00060")).Select(r => (string)r["HZ_Dispositionid"]).Where(d => d != null).ToList();
            var onSite = await ServerRowsWhen("HZP_OnSite_Disposition", rows => dispositions.All(d => rows.Any(r => (string)r["HZ_DispositionID"] == d)));
            Assert.All(dispositions, d => Assert.Contains(onSite, r => (string)r["HZ_DispositionID"] == d && (string)r["HZ_DisposalZone"] == "DISP1"));
            Assert.DoesNotContain(await ServerRows("HZP_TrackingID"), r => (string)r["HZ_Trackingid"] == "00603" || (string)r["HZ_Trackingid"] == "00605");
        }

        [Fact]
        public async Task DoneWithoutDisposalZoneOrUnitDisposesNothing()
        {
            await TestSetup.StartAsync();
            int dispositionsBefore = (await ServerRows("HZP_OnSite_Disposition")).Count;

            // An unknown unit lists nothing; Done without a disposal zone, then with one but no unit.
            string screen = await Screen(SignIn.Concat(new[] { "20", "5 NOSUCH", "1", "1", "6 =Disposal", "1", "1" }).ToArray());

            Assert.Contains("Disposal Zone Required", screen);
            Assert.Contains("At Least One Storage Unit is Required", screen);
            Assert.DoesNotContain("have been disposed", screen);
            Assert.Equal(dispositionsBefore, (await ServerRows("HZP_OnSite_Disposition")).Count);
        }
    }
}
