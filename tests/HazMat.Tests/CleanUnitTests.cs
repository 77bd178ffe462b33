using System;
using System.IO;
using System.Linq;
using System.Net.Http;
using System.Threading.Tasks;
using HazMat.Clients.UI;
using HazMat.DataObjects;
using HazMat.Utils.Helpers;
using Newtonsoft.Json.Linq;
using Stubs.Platform;
using Xamarin.Forms;
using Xunit;

namespace HazMat.Tests
{
    /// <summary>
    /// Clean unit (HZ1011) as a user runs it from the menu, item 6.
    /// </summary>
    public class CleanUnitTests
    {
        [Fact]
        public async Task AnEmptiedUnitIsMarkedCleanAndTheChangeReachesTheServer()
        {
            // The seed's IBC IB000301 is empty and dirty. 1 is Done, then Yes and Ok.
            string screen = await SlowJobScreen.Run("6", "2 IB000301", "1", "1", "1");

            Assert.Contains("Clean 1 Unit", screen);
            Assert.Contains("Unit(s) Cleaned Successfully", screen);
            Assert.Equal("Y", SlowJobScreen.Local<string>("SELECT HZ_Clean FROM HZP_Storage_Units WHERE HZ_Unit = ?", "IB000301"));
            Assert.True(await SlowJobScreen.ServerHas("HZP_Storage_Units", r => (string)r["HZ_Unit"] == "IB000301" && (string)r["HZ_Clean"] == "Y" && r["HZ_DateTimeCleaned"].Type != JTokenType.Null));
            Assert.True(await SlowJobScreen.ServerHas("HZP_System_History", r => (string)r["HZ_InUnit"] == "IB000301" && (string)r["HZ_ActivityCode"] == "22"));
        }

        [Fact]
        public async Task AUnitThatStillHoldsWasteIsNotCleaned()
        {
            // DR000102 holds tracked item 00103.
            string screen = await SlowJobScreen.Run("6", "2 DR000102", "1", "1", "1", "1");

            Assert.Contains("Storage Unit DR000102 is not empty.", screen);
            Assert.Contains("Unit(s) Cleaned With Warnings.", screen);
            Assert.Null(SlowJobScreen.Local<string>("SELECT HZ_DateTimeCleaned FROM HZP_Storage_Units WHERE HZ_Unit = ?", "DR000102"));
            Assert.Equal(0, SlowJobScreen.Local<int>("SELECT COUNT(*) FROM HZP_System_History WHERE HZ_InUnit = ? AND HZ_ActivityCode = '22'", "DR000102"));
        }
    }

    /// <summary>
    /// The program as a user runs it (App on the text screen with the host's services, against
    /// the server replacement), signed in as the seed's user, and what it left behind.
    /// </summary>
    static class SlowJobScreen
    {
        /// <summary>Signs in, then gives the menu the lines; returns what the screen showed.</summary>
        public static async Task<string> Run(params string[] lines)
        {
            TimeSpan quiet = TextScreen.QuietTime;
            try
            {
                // The jobs' operations show nothing while they run: wait longer before the next line.
                TextScreen.QuietTime = TimeSpan.FromSeconds(1);
                return await TestSetup.Screen(new[] { "2 DEMO", "3 demo123", "5" }.Concat(lines).ToArray());
            }
            finally
            {
                TextScreen.QuietTime = quiet;
            }
        }

        /// <summary>One value from the local tables.</summary>
        public static T Local<T>(string sql, params object[] args)
        {
            using (var db = DependencyService.Get<HazMatDLL.ISQLite>().GetConnection())
                return db.ExecuteScalar<T>(sql, args);
        }

        /// <summary>Whether the server replacement holds such a row, waiting up to ten seconds for the push.</summary>
        public static async Task<bool> ServerHas(string table, Func<JToken, bool> match)
        {
            using (var client = new HttpClient())
            {
                client.DefaultRequestHeaders.Add("InstallationCode", "DEMO01");
                for (int i = 0; i < 100; i++)
                {
                    if (JArray.Parse(await client.GetStringAsync(TestSetup.ServerUrl + "tables/" + table)).Any(match))
                        return true;
                    await Task.Delay(100);
                }
            }
            return false;
        }
    }
}
