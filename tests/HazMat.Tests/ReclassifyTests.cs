using System.IO;
using System.Threading.Tasks;
using Xunit;

namespace HazMat.Tests
{
    /// <summary>
    /// Reclassify (HZ1028) as a user runs it from the menu, item 10.
    /// </summary>
    public class ReclassifyTests
    {
        [Fact]
        public async Task TheUnitAndItsWasteTakeTheNewCodeAndTheUnitIsLabelled()
        {
            string label = HazMat.Host.FilePrinter.FileFor("00:06:66:00:51:8F");
            int printed = File.Exists(label) ? File.ReadAllText(label).Length : 0;

            // 2 takes the unit, 3 the waste code; 1 is Done, then Yes and Ok twice.
            string screen = await SlowJobScreen.Run("10", "2 DR000102", "3 W003", "1", "1", "1", "1");

            Assert.Contains("Reclassify 1 Units to Waste Paper and cardboard", screen);
            Assert.Contains("All Units Reclassified Successfully", screen);
            Assert.Equal("W003", SlowJobScreen.Local<string>("SELECT HZ_LastWaste FROM HZP_Storage_Units WHERE HZ_Unit = ?", "DR000102"));
            Assert.Equal("W003", SlowJobScreen.Local<string>("SELECT HZ_Waste FROM HZP_TrackingID WHERE HZ_Trackingid = ?", "00103"));
            Assert.Contains("PT \"W003\"", File.ReadAllText(label).Substring(printed));
            Assert.True(await SlowJobScreen.ServerHas("HZP_TrackingID", r => (string)r["HZ_Trackingid"] == "00103" && (string)r["HZ_Waste"] == "W003"));
        }
    }
}
