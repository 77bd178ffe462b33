/*
 * Quantifies DR000101 from menu item 11 on SlowJobScreen. It checks that the unit's tracked items
 * sum to the net weight, that a label with that quantity was printed, and that a history row of
 * activity 14 reached the server. The second test leaves the weight out and checks that the sum is
 * unchanged.
 */
using System.IO;
using System.Threading.Tasks;
using Xunit;

namespace HazMat.Tests
{
    /// <summary>
    /// Quantify (HZ1029) as a user runs it from the menu, item 11: tab 1 takes the unit, tab 3
    /// the weight.
    /// </summary>
    public class QuantifyTests
    {
        [Fact]
        public async Task TheWeightLessTheTareIsSharedOverTheItemsAndLabelled()
        {
            string label = HazMat.Host.FilePrinter.FileFor("00:06:66:00:51:8F");
            // Records the label file's length before the run, or 0 when it does not exist yet, so
            // only text appended by this run is searched.
            int printed = File.Exists(label) ? File.ReadAllText(label).Length : 0;

            // 100 kg with the drum's 15 kg tare included (6 toggles it); 1 is Done, then Ok.
            string screen = await SlowJobScreen.Run("11", "2 DR000101", "t 3", "5 100", "6", "1", "1");

            Assert.Contains("Operation completed successfully.", screen);
            // 100 kg entered with the 15 kg tare included gives 100 − 15 = 85 over all items,
            // compared to four decimal places.
            Assert.Equal(85.0, SlowJobScreen.Local<double>("SELECT SUM(HZ_Qty) FROM HZP_TrackingID WHERE HZ_Unit = ?", "DR000101"), 4);
            Assert.Contains("UNIT DR000101", File.ReadAllText(label).Substring(printed));
            Assert.Contains("Qty: 85.00 KG", File.ReadAllText(label).Substring(printed));
            // The history row must carry activity code 14 and the 85 target quantity.
            Assert.True(await SlowJobScreen.ServerHas("HZP_System_History", r => (string)r["HZ_InUnit"] == "DR000101" && (string)r["HZ_ActivityCode"] == "14" && (double)r["HZ_TargetQty"] == 85.0));
        }

        [Fact]
        public async Task WithoutAWeightNothingIsQuantified()
        {
            await SlowJobScreen.Run();
            // The starting sum is read just before the run so the comparison does not depend on
            // earlier tests.
            double before = SlowJobScreen.Local<double>("SELECT SUM(HZ_Qty) FROM HZP_TrackingID WHERE HZ_Unit = ?", "DR000101");

            string screen = await SlowJobScreen.Run("11", "2 DR000101", "1", "1");

            Assert.Contains("Weight Quantity Required", screen);
            Assert.Equal(before, SlowJobScreen.Local<double>("SELECT SUM(HZ_Qty) FROM HZP_TrackingID WHERE HZ_Unit = ?", "DR000101"), 4);
        }
    }
}
