using System;
using System.Globalization;
using System.Linq;
using System.Threading.Tasks;
using HazMat.DataObjects;
using Newtonsoft.Json.Linq;
using Xamarin.Forms;
using Xunit;
using static HazMat.Tests.TestSetup;

namespace HazMat.Tests
{
    /// <summary>
    /// Inspect zone (SELRIZA_INSPECTZONE) as a user runs it on the text screen, against the server
    /// replacement: the seed's zone INSP1 (to be inspected) holds DR000711 (tracked item 00711,
    /// 20 KG) and DR000712; the checklist asks "Label legible" (Y passes) and "Unit leaking" (N
    /// passes).
    /// </summary>
    public class InspectZoneTests
    {
        static T Local<T>(string sql, params object[] args)
        {
            using (var db = DependencyService.Get<HazMatDLL.ISQLite>().GetConnection())
                return db.ExecuteScalar<T>(sql, args);
        }

        [Fact]
        public async Task NonConformingUnitIsRecordedWithItsWeightAndTheZoneCompleted()
        {
            // The same week of last year already has its finished header, which must stay as it is.
            await StartAsync();
            HazMat.Clients.Portable.ViewModelBase.Init();
            var lastYear = new HZP_SELRIZA_Inspection_Results_Header { HZ_Site = "SITE1", HZ_Zone = "INSP1", HZ_Year = (DateTime.Now.Year - 1).ToString(),
                HZ_WeekOfYear = (short)CultureInfo.CurrentCulture.Calendar.GetWeekOfYear(DateTime.Now, CalendarWeekRule.FirstFourDayWeek, DayOfWeek.Monday),
                HZ_StartedUser = "LASTYEAR", HZ_FinishedUser = "LASTYEAR", HZ_FinishedDate = DateTime.UtcNow.AddYears(-1) };
            await Stores.Inspection_Results_HeaderStore.InsertAsync(lastYear);

            // 21 opens Inspect Zone: 6 picks the zone, 7 takes the unit and opens its inspection
            // (2 the comment, 4 and 6 the answers; tab 2's entry 7 the weight; toolbar 1 saves);
            // toolbar 1 completes the zone, 1 says yes, 1 acknowledges.
            string screen = await Screen("2 DEMO", "3 demo123", "5", "r", "21", "6 =INSP1", "7 DR000711",
                "2 Drum dented", "4 Y", "6 Y", "t 2", "7 25", "t 1", "1", "t 3", "t 1", "1", "1", "1");

            Assert.Contains("== DR000711 Inspection ==", screen);
            Assert.Contains("[3] Button: Edit", screen);
            Assert.Contains("Are you sure you want to complete inspection of Inspection bay", screen);
            Assert.Contains("Zone Was Inspected Successfully", screen);
            Assert.Equal("N", Local<string>("SELECT HZ_Conforming_YN FROM HZP_SELRIZA_Inspection_Results WHERE HZ_Unit = ?", "DR000711"));
            Assert.Equal(25, Local<double>("SELECT HZ_Qty FROM HZP_TrackingID WHERE HZ_Trackingid = ?", "00711"));

            JArray results = await CycleCountTests.ServerRowsOnce("HZP_SELRIZA_Inspection_Results", r => (string)r["HZ_Unit"] == "DR000711");
            Assert.Contains(results, r => (string)r["HZ_Unit"] == "DR000711" && (string)r["HZ_Zone"] == "INSP1" && (string)r["HZ_Conforming_YN"] == "N"
                && (string)r["HZ_Result1"] == "P" && (string)r["HZ_Result2"] == "F" && (string)r["HZ_Comment"] == "Drum dented");
            JArray headers = await CycleCountTests.ServerRowsOnce("HZP_SELRIZA_Inspection_Results_Header", r => (string)r["HZ_Zone"] == "INSP1" && r["HZ_FinishedDate"].Type != JTokenType.Null);
            Assert.Contains(headers, r => (string)r["HZ_Zone"] == "INSP1" && (string)r["HZ_FinishedUser"] == "DEMO" && (string)r["HZ_Year"] == DateTime.Now.Year.ToString());
            Assert.Equal("LASTYEAR", Local<string>("SELECT HZ_FinishedUser FROM HZP_SELRIZA_Inspection_Results_Header WHERE id = ?", lastYear.id));
            Assert.Contains(await ServerRows("HZP_TrackingID"), r => (string)r["HZ_Trackingid"] == "00711" && (double)r["HZ_Qty"] == 25);
        }

        [Fact]
        public async Task UnknownUnitOrUnitOfAnotherZoneRecordsNothing()
        {
            // In zone CC1: an unknown unit, then INSP1's DR000712, declined (2).
            string screen = await Screen("2 DEMO", "3 demo123", "5", "r", "21", "6 =CC1", "7 DR000799", "1", "7 DR000712", "2");

            Assert.Contains("Not Valid Storage Unit: DR000799", screen);
            Assert.Contains("Unit DR000712 is in Zone INSP1 Inspect it with Zone Cycle count bay", screen);
            Assert.DoesNotContain("Inspection ==", screen);
            Assert.Null(Local<string>("SELECT HZ_Unit FROM HZP_SELRIZA_Inspection_Results WHERE HZ_Unit IN (?, ?)", "DR000799", "DR000712"));
            Assert.Null(Local<string>("SELECT HZ_Zone FROM HZP_SELRIZA_Inspection_Results_Header WHERE HZ_Zone = ?", "CC1"));
            Assert.DoesNotContain(await ServerRows("HZP_SELRIZA_Inspection_Results"), r => (string)r["HZ_Unit"] == "DR000799" || (string)r["HZ_Unit"] == "DR000712");
        }
    }
}
