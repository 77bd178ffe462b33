/*
 * Runs pending-container acceptance and rejection on the text screen and checks the tables locally
 * and on the server. Accepting moves a container out of the pending table into storage units with
 * a tracked item, and Identify Waste then shows its history. Rejecting moves it into the rejected
 * table, and scanning it again is refused. An unknown container writes nothing. Scalar reads one
 * value from local SQLite with positional parameters.
 */
using System.Linq;
using System.Net.Http;
using System.Threading.Tasks;
using HazMat.DataObjects;
using HazMat.Utils.Helpers;
using Newtonsoft.Json.Linq;
using Xamarin.Forms;
using Xunit;
using static HazMat.Tests.TestSetup;

namespace HazMat.Tests
{
    /// <summary>
    /// Pending units (PENDING_UNITS) as a user runs them on the text screen, against the server
    /// replacement: the seed's pending containers PU000901 and PU000902.
    /// </summary>
    public class PendingUnitsTests
    {
        /// <summary>
        /// Opens a new connection for each query and disposes it afterwards.
        /// </summary>
        static T Scalar<T>(string sql, params object[] args)
        {
            using (var db = DependencyService.Get<HazMatDLL.ISQLite>().GetConnection())
                return db.ExecuteScalar<T>(sql, args);
        }

        [Fact]
        public async Task AcceptedContainerBecomesAStorageUnitWithItsTrackedItem()
        {
            // 22 opens Pending Units: 1 is the container, 5 the comment, 6 Accept; then Identify
            // Waste (14) shows the accepted container with its history.
            string screen = await Screen("2 DEMO", "3 demo123", "5", "?[22] Pending Units", "22", "?== Pending Units ==", "1 PU000901", "5 Checked at gate", "6", "1", "b", "?[14] Identify Waste", "14", "?== Identify Waste ==", "3 PU000901");

            // The drum number D01 shown on screen is the pending container's own data, shown once
            // it is scanned.
            Assert.Contains("[2] Entry (Drum No): D01", screen);
            Assert.Contains("Container has been ACCEPTED.", screen);
            // The comment is in the WHERE clause, so this passes only if the unit landed in ACCUM1
            // and kept the entered comment.
            Assert.Equal("ACCUM1", Scalar<string>("SELECT HZ_Zone FROM HZP_Storage_Units WHERE HZ_Unit = ? AND HZ_AcceptedComment = ?", "PU000901", "Checked at gate"));
            // The tracked item carries the pending container's 42 of W001.
            Assert.Equal(42.0, Scalar<double>("SELECT HZ_Qty FROM HZP_TrackingID WHERE HZ_Unit = ? AND HZ_Waste = ?", "PU000901", "W001"));
            // The pending row must be gone once the container is accepted.
            Assert.Equal(0, Scalar<int>("SELECT COUNT(*) FROM HZP_Storage_Unit_Pending WHERE HZ_Unit = ?", "PU000901"));
            // The search starts at the last echo of the Identify Waste scan, so the history line
            // must appear in that lookup; if the echo is missing, LastIndexOf gives -1 and
            // Substring throws.
            Assert.Contains("Container Accepted | (Mobile App) Container (PU000901) has been accepted.", screen.Substring(screen.LastIndexOf("> 3 PU000901")));
            Assert.Contains(await ServerRows("HZP_Storage_Units"), r => (string)r["HZ_Unit"] == "PU000901");
            Assert.Contains(await ServerRows("HZP_TrackingID"), r => (string)r["HZ_Unit"] == "PU000901");
            Assert.DoesNotContain(await ServerRows("HZP_Storage_Unit_Pending"), r => (string)r["HZ_Unit"] == "PU000901");
        }

        [Fact]
        public async Task RejectedOrUnknownContainerIsRefusedWhenScanned()
        {
            // PU000902 is rejected, then scanned again; ZZ123 is known nowhere.
            string screen = await Screen("2 DEMO", "3 demo123", "5", "?[22] Pending Units", "22", "?== Pending Units ==", "1 PU000902", "5 Leaking", "7", "1", "1 PU000902", "1", "1 ZZ123", "1");

            Assert.Contains("Container has been REJECTED.", screen);
            // The second scan of the same container is refused because a rejected row now exists.
            Assert.Contains("Container has already been rejected.", screen);
            Assert.Contains("Container not known to HazMat", screen);
            Assert.Equal("Leaking", Scalar<string>("SELECT HZ_RejectedComment FROM HZP_Storage_Unit_Rejected WHERE HZ_Unit = ?", "PU000902"));
            // An unknown container gets no rejected row.
            Assert.Equal(0, Scalar<int>("SELECT COUNT(*) FROM HZP_Storage_Unit_Rejected WHERE HZ_Unit = ?", "ZZ123"));
            Assert.Contains(await ServerRows("HZP_Storage_Unit_Rejected"), r => (string)r["HZ_Unit"] == "PU000902");
            // Rejection also removes the container from the server's pending table.
            Assert.DoesNotContain(await ServerRows("HZP_Storage_Unit_Pending"), r => (string)r["HZ_Unit"] == "PU000902");
        }

        [Fact]
        public async Task UnknownContainerScannedAfterAKnownOneLeavesNothingToAccept()
        {
            // PU000903 is found, ZZ124 is not; Accept (6) then has no container.
            string screen = await Screen("2 DEMO", "3 demo123", "5", "?[22] Pending Units", "22", "?== Pending Units ==", "1 PU000903", "1 ZZ124", "1", "6", "1");

            // The failed scan of ZZ124 leaves no current container, so Accept has nothing to act
            // on.
            Assert.Contains("Container not known to HazMat", screen);
            Assert.Contains("No container has been specified", screen);
            Assert.DoesNotContain("Container has been ACCEPTED.", screen);
            // PU000903 is still pending and has not become a storage unit.
            Assert.Equal(1, Scalar<int>("SELECT COUNT(*) FROM HZP_Storage_Unit_Pending WHERE HZ_Unit = ?", "PU000903"));
            Assert.Equal(0, Scalar<int>("SELECT COUNT(*) FROM HZP_Storage_Units WHERE HZ_Unit = ?", "PU000903"));
        }
    }
}
