using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net.Http;
using System.Threading.Tasks;
using HazMat.Clients.Portable;
using HazMat.Clients.UI;
using HazMat.DataObjects;
using HazMat.DataObjects.HelperObjects;
using HazMat.DataStore.Abstractions;
using HazMat.Utils.Helpers;
using Newtonsoft.Json.Linq;
using Stubs.Platform;
using Xamarin.Forms;
using Xunit;
using static HazMat.Tests.TestSetup;

namespace HazMat.Tests
{
    /// <summary>Create waste (HZ1005) through its view model, as its pages call it.</summary>
    public class CreateWasteTests
    {
        /// <summary>
        /// Signs the seed's user in on the text screen, which syncs the site's data and gets this
        /// device its ID ranges (the signed-in user carries the device id that the IDs are taken
        /// under); gives the app, its menu open.
        /// </summary>
        static async Task<App> SignInAsync()
        {
            Settings.InitURL = TestSetup.ServerUrl;
            HazMat.Host.Program.Register();
            var app = new App();
            TextScreen.Run(app, new StringReader("2 DEMO\n3 demo123\n5\n"), new StringWriter());
            // The screen is quiet while the first sync runs; it is done when the menu opens.
            for (int i = 0; i < 1200 && !(app.MainPage is NavigationPage menu && menu.CurrentPage is HazMat.Clients.UI.Pages.HazMat.MenuPage); i++)
                await Task.Delay(100);
            Assert.IsType<HazMat.Clients.UI.Pages.HazMat.MenuPage>(((NavigationPage)app.MainPage).CurrentPage);
            return app;
        }

        /// <summary>Opens the job's view model with the applet's parameters.</summary>
        static async Task<CreateWasteViewModel> OpenAsync()
        {
            await SignInAsync();
            var appParams = (List<HZP_MobileMenusAppletDetails>)await Stores.MobileMenusAppletDetailsStore.GetMobileMenusAppletDetailsByApp(false, "MAIN", "Create Waste");
            // As CreateWasteNavigationPage, its basic page (zones, then the lists on appearing) and its
            // printing page set it up.
            var vm = new CreateWasteViewModel(null, appParams);
            vm.newWaste.ComplianceDate = DateTime.Now;
            vm.newWaste.NumberOfTrackingIDLabels = 0;
            vm.newWaste.NumberOfUnitLabels = 0;
            await vm.setCreateZoneByString(Globals.user.HZ_Zone);
            await vm.setMoveZoneByString(Globals.user.HZ_Zone);
            await vm.ExecuteLoadAllCommandAsync(false);
            vm.NumberOfUnitLabels = (int)vm.newWaste.giParamNumOfUnitLabels;
            await vm.setStorageUnitPrinterByString(vm.newWaste.gsPrinterToUse);
            return vm;
        }

        /// <summary>The unit typed on the basic page: its type and zone follow it.</summary>
        static async Task EnterUnitAsync(CreateWasteViewModel vm, string unit)
        {
            Assert.True(await vm.setStorageUnitByString(unit, true));
            await vm.setStorageUnitTypeByString(vm.StorageUnitObject.HZ_UnitType);
            await vm.setMoveZoneByString(vm.StorageUnitObject.HZ_Zone);
            await vm.setCreateZoneByString(vm.StorageUnitObject.HZ_Zone);
        }


        [Fact]
        public async Task TwoWastesGoIntoOneUnitWithTheirHistoryAndLabels()
        {
            await TestSetup.StartAsync();
            HZT_Users user = Globals.user;
            try
            {
                await TwoWastesIntoOneUnit();
            }
            finally
            {
                Globals.user = user;
            }
        }

        static async Task TwoWastesIntoOneUnit()
        {
            var vm = await OpenAsync();
            await EnterUnitAsync(vm, "DR000103");
            var created = new List<Msg_Action>();
            foreach (var (waste, kg) in new[] { ("W001", 40m), ("W002", 30m) })
            {
                Assert.True(await vm.setWasteCodeByString(waste));
                await vm.setUOMByString(vm.WasteCode.HZ_UOM);
                vm.TotalWeightOrAdditional_Index = 0;
                vm.WasteQtyAdditional = kg;
                Assert.Equal(kg, vm.QtyToTransact);

                var ok = (await vm.CreateRecord()).Single(m => m.Type == 0);
                Assert.Equal(0, (await vm.PrintLabels(ok.UnitIDs, ok.TrackingIDs)).Type);
                created.Add(ok);
            }
            // What SyncCreated pushes after each save.
            Assert.True(await Stores.Client_NextIDsStore.SyncAsync());
            Assert.True(await Stores.StorageUnitStore.SyncAsync());
            Assert.True(await Stores.TrackingidStore.SyncAsync());
            Assert.True(await Stores.SystemHistoryStore.SyncAsync());

            var items = created.Select(m => m.TrackingIDs).ToList();
            Assert.Equal(2, items.Distinct().Count());
            var local = (await Stores.TrackingidStore.GetTrackingidsForStorageUnit("DR000103", false)).Where(t => items.Contains(t.HZ_Trackingid)).ToList();
            Assert.Equal(new[] { "W001", "W002" }, local.Select(t => t.HZ_Waste).OrderBy(w => w));
            var localHistory = await Stores.SystemHistoryStore.GetStorageUnitHistory("DR000103");
            var serverItems = await ServerRows("HZP_TrackingID");
            var serverHistory = await ServerRows("HZP_System_History");
            foreach (var item in local)
            {
                Assert.Contains(serverItems, r => (string)r["HZ_Trackingid"] == item.HZ_Trackingid && (string)r["HZ_Unit"] == "DR000103" && (decimal)r["HZ_Qty"] == item.HZ_Qty);
                Assert.Contains(localHistory, h => h.HZ_TrackingID == item.HZ_Trackingid);
                Assert.Contains(serverHistory, r => (string)r["HZ_TrackingID"] == item.HZ_Trackingid && (string)r["HZ_InUnit"] == "DR000103");
            }
            string labels = File.ReadAllText(HazMat.Host.FilePrinter.FileFor(vm.StorageUnitPrinter.HZ_MacAddress));
            Assert.Contains("WASTE SOLVENTS", labels);
            Assert.Contains("WASTE MINERAL OIL", labels);
        }

        [Fact]
        public async Task AnUnknownWasteCodeIsRefusedWithTheCodesMessageAndNothingIsCreated()
        {
            await TestSetup.StartAsync();
            HZT_Users user = Globals.user;
            try
            {
                var app = await SignInAsync();
                int before = (await Stores.TrackingidStore.GetItemsAsync(false)).Count();
                var screen = new StringWriter();

                // 3 opens Create Waste: 2 is the unit, 6 the waste code; its alert answered, 1 is Done.
                TextScreen.Run(app, new StringReader("3\n2 DR000102\n6 W999\n1\n1\n1\n"), screen);

                Assert.Contains("No item found for ID W999", screen.ToString());
                Assert.Contains("Profile ID Required", screen.ToString());
                Assert.Equal(before, (await Stores.TrackingidStore.GetItemsAsync(false)).Count());
            }
            finally
            {
                Globals.user = user;
            }
        }
    }
}
