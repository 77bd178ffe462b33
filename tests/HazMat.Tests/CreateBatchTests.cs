using System.IO;
using System.Linq;
using System.Threading.Tasks;
using HazMat.Host;
using Newtonsoft.Json.Linq;
using Xunit;
using static HazMat.Tests.TestSetup;

namespace HazMat.Tests
{
    /// <summary>
    /// Create batch (CREATEBATCH) on the text screen: batches made from a root and a description,
    /// each one's label printed on BT01 in the seed's BATCH format.
    /// </summary>
    public class CreateBatchTests
    {
        static readonly string[] SignIn = { "2 DEMO", "3 demo123", "5", "r" };

        [Fact]
        public async Task BatchesAreCreatedAndTheirLabelsPrinted()
        {
            // 25 opens the applet: 2 the root, 3 the description, 4 how many; on tab 2 the printer
            // and one label each; 1 Done, Yes, the printer reminder, the summary.
            string screen = await Screen(SignIn.Concat(new[] { "25", "2 CB", "3 Test drums", "4 2", "t 2", "2 =BT01", "3 1", "1", "1", "1", "1" }).ToArray());

            Assert.Contains("Creating 2 Batches For Batch ID CB", screen);
            Assert.Contains("2 Batches Created", screen);
            var batches = await DisposeTests.ServerRowsWhen("HZP_Batch_Info", rows => rows.Count(r => ((string)r["HZ_BatchNo"]).StartsWith("CB-")) == 2);
            Assert.Contains(batches, r => (string)r["HZ_BatchNo"] == "CB-1" && (string)r["HZ_Description"] == "Test drums (1)" && (string)r["HZ_Site"] == "SITE1");
            Assert.Contains(batches, r => (string)r["HZ_BatchNo"] == "CB-2" && (string)r["HZ_Description"] == "Test drums (2)");
            string labels = File.ReadAllText(FilePrinter.FileFor("00:06:66:00:51:8F"));
            Assert.Contains("BATCH CB-1", labels);
            Assert.Contains("BATCH CB-2", labels);
        }

        [Fact]
        public async Task NewNumbersFollowTheHighestExistingOneForTheRoot()
        {
            // GAP-2 stands without a GAP-1: the new batch is GAP-3, not a second GAP-2.
            await StartAsync();
            await JobScreen.PostAsync("HZP_Batch_Info", new JObject { ["id"] = "GAP-2", ["HZ_InstallationCode"] = "DEMO01", ["HZ_BatchNo"] = "GAP-2", ["HZ_Description"] = "Gap (2)", ["HZ_Site"] = "SITE1" });
            string screen = await Screen(SignIn.Concat(new[] { "25", "2 GAP", "3 Gap test", "4 1", "1", "1", "1" }).ToArray());

            Assert.Contains("Already 1 Batches For Batch ID GAP", screen);
            Assert.Contains("1 Batches Created", screen);
            var batches = await DisposeTests.ServerRowsWhen("HZP_Batch_Info", rows => rows.Any(r => (string)r["HZ_BatchNo"] == "GAP-3"));
            Assert.Contains(batches, r => (string)r["HZ_BatchNo"] == "GAP-3" && (string)r["HZ_Description"] == "Gap test (3)");
            Assert.Single(batches, r => (string)r["HZ_BatchNo"] == "GAP-2");
        }

        [Fact]
        public async Task RootWithoutDescriptionCreatesNothing()
        {
            string screen = await Screen(SignIn.Concat(new[] { "25", "2 NODESC", "1", "1" }).ToArray());

            Assert.Contains("No Description For Batch Specified", screen);
            Assert.DoesNotContain(await ServerRows("HZP_Batch_Info"), r => ((string)r["HZ_BatchNo"]).StartsWith("NODESC"));
        }
    }
}
