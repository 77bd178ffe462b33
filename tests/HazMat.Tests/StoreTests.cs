/*
 * Tests call the stores directly against the server replacement, after the shared start has signed
 * the seed user in. They cover a lookup by name after a pull, an insert pushed by sync, and
 * tracking items pulled for a list of units. They also cover a deletion record made on the server
 * that removes a local zone row. Rows posted straight to the server carry the InstallationCode
 * header DEMO01, the same code the seed user has.
 */
using System;
using System.Linq;
using System.Net.Http;
using System.Threading.Tasks;
using HazMat.DataObjects;
using HazMat.DataStore.Abstractions;
using HazMat.Utils.Helpers;
using Newtonsoft.Json.Linq;
using Xamarin.Forms;
using Xunit;
using static HazMat.Tests.TestSetup;

namespace HazMat.Tests
{
    public class StoreTests
    {
        [Fact]
        public async Task ZoneTypeIsFoundByNameAfterAPull()
        {
            await TestSetup.StartAsync();
            await Stores.ZoneTypesStore.GetItemsAsync(true);

            // The name has spaces and is lower case; the test expects the lookup to find DISPOSAL
            // anyway.
            var type = await Stores.ZoneTypesStore.GetZoneTypeByName(" disposal ");

            Assert.Equal("DISPOSAL", type.HZ_ZoneType);
            // An unknown name gives null rather than an exception.
            Assert.Null(await Stores.ZoneTypesStore.GetZoneTypeByName("NOSUCHTYPE"));
        }

        [Fact]
        public async Task InsertedRowReachesTheBackEndOnSync()
        {
            await TestSetup.StartAsync();
            var zone = new HZP_Zone { HZ_InstallationCode = "DEMO01", HZ_Site = "SITE1", HZ_Zone = "NEWZONE", HZ_Description = "Pushed zone" };

            Assert.True(await Stores.ZoneStore.InsertAsync(zone));
            Assert.True(await Stores.ZoneStore.SyncAsync());

            // zone.id is read after InsertAsync and must equal the id of the server's row.
            Assert.Contains(await ServerRows("HZP_Zone"), r => (string)r["id"] == zone.id && (string)r["HZ_Zone"] == "NEWZONE");
        }

        [Fact]
        public async Task UnitsPulledForTheirTrackedItemsKeepTheReceivedOnes()
        {
            await TestSetup.StartAsync();
            HazMat.Clients.Portable.ViewModelBase.Init();
            // Posted straight to the server, so the local store has this row only after a pull.
            await JobScreen.PostAsync("HZP_TrackingID", new JObject { ["id"] = Guid.NewGuid().ToString().ToUpper(), ["HZ_InstallationCode"] = "DEMO01", ["HZ_Trackingid"] = "09901",
                ["HZ_Unit"] = "DR009901", ["HZ_Qty"] = 5, ["HZ_OriginalDateReceived"] = "2025-02-01T10:00:00" });
            var units = new System.Collections.Generic.List<HZP_Storage_Units> { new HZP_Storage_Units { HZ_Unit = "DR009901" } };

            // With true the store pulls for the listed units; exactly one tracking row, 09901,
            // comes back.
            Assert.Equal("09901", Assert.Single(await Stores.TrackingidStore.GetTrackingidsForStorageUnits(units, true)).HZ_Trackingid);
            // Asked again with false, the row received by the pull is still there.
            Assert.Single(await Stores.TrackingidStore.GetTrackingidsForStorageUnits(units, false));
        }

        [Fact]
        public async Task DeletedRowsAreRemovedLocallyAfterTheirSync()
        {
            await TestSetup.StartAsync();
            var zone = new HZP_Zone { HZ_InstallationCode = "DEMO01", HZ_Site = "SITE1", HZ_Zone = "GONE", HZ_Description = "Deleted on the server" };
            // Inserted locally only; it is never synced up.
            await Stores.ZoneStore.InsertAsync(zone);
            using (var client = new HttpClient())
            {
                client.DefaultRequestHeaders.Add("InstallationCode", "DEMO01");
                // The deletion record names the table and the local zone's id.
                var row = new JObject { ["id"] = Guid.NewGuid().ToString().ToUpper(), ["HZ_TableName"] = "HZP_Zone", ["HZ_DeletedID"] = zone.id };
                (await client.PostAsync(TestSetup.ServerUrl + "tables/HZT_DeletedRows", new StringContent(row.ToString(), System.Text.Encoding.UTF8, "application/json"))).EnsureSuccessStatusCode();
            }

            Assert.True(await Stores.DeletedRowsStore.SyncAsync());

            // The removal may finish after SyncAsync returns, so this polls up to 50 times at 100
            // ms, about 5 seconds.
            for (int i = 0; i < 50 && (await Stores.ZoneStore.GetItemsForSiteAsync("SITE1")).Any(z => z.id == zone.id); i++)
                await Task.Delay(100);
            Assert.DoesNotContain(await Stores.ZoneStore.GetItemsForSiteAsync("SITE1"), z => z.id == zone.id);
        }
    }
}
