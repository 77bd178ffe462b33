/*
 * Packing an exit sign into a container is tested by driving its view model directly, as its tabs
 * and Done would. SignAsync starts the server replacement, registers the host's services, loads
 * the stores the view model reads and builds it with applet parameters given in code. It then
 * fills in a sign found by serial, bound for DR000105, under a pre-printed tracking ID, with one
 * H-3 nuclide of the given activity. Each test then calls CreateRecord. One pushes the new rows
 * and checks them locally and on the server; the other checks the refusal for too much activity.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net.Http;
using System.Threading.Tasks;
using HazMat.Clients.Portable;
using HazMat.DataObjects;
using HazMat.DataObjects.HelperObjects;
using HazMat.DataStore.Abstractions;
using HazMat.Utils.Helpers;
using Newtonsoft.Json.Linq;
using Xamarin.Forms;
using Xunit;
using static HazMat.Tests.TestSetup;

namespace HazMat.Tests
{
    /// <summary>Exit sign (HZ1037) through its view model, as its three tabs and Done call it.</summary>
    public class ExitSignTests
    {
        /// <summary>
        /// One applet parameter row, named and valued as the menu's details would carry it.
        /// </summary>
        static HZP_MobileMenusAppletDetails Param(string name, string value) => new HZP_MobileMenusAppletDetails { HZ_ParamName = name, HZ_ParamValue = value };

        /// <summary>The seed's parameters; a sign by serial into DR000105 with a pre-printed tracking ID.</summary>
        static async Task<ExitSignViewModel> SignAsync(string serial, string trackingID, decimal activity)
        {
            await TestSetup.StartAsync();
            HazMat.Host.Program.Register();
            ViewModelBase.Init();
            await Stores.StorageUnitStore.GetItemsAsync(true);
            await Stores.TrackingidStore.GetItemsAsync(true);
            await Stores.WasteMasterStore.GetItemsAsync(true);
            await Stores.Nuclide_ListStore.GetItemsAsync(true);
            await Stores.StorageUnitTypeStore.GetItemsAsync(true);
            await Stores.ZoneStore.GetItemsAsync(true);
            await Stores.ZoneTypesStore.GetItemsAsync(true);
            await Stores.SysParamStore.GetItemsAsync(true);
            // TOUNITMAXACTIVITY is the container's cap: the second test's 5000 is above 2000, the
            // first test's 100 is under it.
            var vm = new ExitSignViewModel(null, new List<HZP_MobileMenusAppletDetails>
            {
                Param("UOM", "MBQ"), Param("WASTECODE", "W007"), Param("EXTENSIONTYPE", "EXITSIGN"), Param("EXTENSIONTYPETEXT", "Exit Sign"),
                Param("TOUNITMAXACTIVITY", "2000"), Param("USETRACKINGPREPRINTS", "YES"), Param("DEFAULTSEARCHMETHOD", "S"),
            });
            Assert.True(await vm.setWasteCodeByString(vm.exitSign.gsWASTECODE));
            Assert.True(await vm.setStorageUnitObjectByString("DR000105"));
            vm.InToStorageUnit = "DR000105";
            Assert.True(await vm.setrackingID_ExtensionBySerialAsync(serial));
            // The pre-printed ID must not already be tracked before the view model takes it.
            Assert.False(await vm.trackingIDAlreadyExists(trackingID));
            vm.prePrintedTrackingID = trackingID;
            vm.ItemType = "Exit Sign";
            vm.Manufacturer = "Acme Signs";
            vm.Model = "M-200";
            vm.Licence = "LIC-42";
            vm.ManufactureDate = DateTime.Today;
            // The sign's single nuclide carries the activity that SignAsync was given, so each
            // test sets the total that CreateRecord weighs against the cap.
            vm.ItemNuclides.Add(new ItemNuclide { HZ_Nuclide = await vm.getNuclideByString("H-3"), HZ_InitialActivity = activity });
            return vm;
        }

        [Fact]
        public async Task SignPackedBySerialIsTrackedInTheContainerAndReachesTheBackEnd()
        {
            var vm = await SignAsync("SN-T100", "EXT0100", 100);

            List<Msg_Action> messages = await vm.CreateRecord();
            // Pushes the tracked item and its extension so that the server's rows can be read back
            // below.
            Assert.True(await Stores.TrackingidStore.SyncAsync());
            Assert.True(await Stores.TrackingID_ExtensionStore.SyncAsync());

            Assert.Equal("Item Packed Successfully", string.Join(" / ", messages.Select(m => m.Message)));
            HZP_TrackingID item = (await Stores.TrackingidStore.GetTrackingID("EXT0100")).Single();
            Assert.Equal("DR000105", item.HZ_Unit);
            Assert.Equal(100m, item.HZ_Qty);
            Assert.Contains(await ServerRows("HZP_TrackingID"), r => (string)r["HZ_Trackingid"] == "EXT0100" && (string)r["HZ_Unit"] == "DR000105");
            Assert.Contains(await ServerRows("HZP_TrackingID_Extension"), r => (string)r["HZ_Trackingid"] == "EXT0100" && (string)r["HZ_SerialNo"] == "SN-T100"
                && (string)r["HZ_LicenceNo"] == "LIC-42" && (string)r["HZ_Nuclide"] == "H-3");
        }

        [Fact]
        public async Task SignAboveTheContainersMaximumActivityIsRefusedAndNothingIsTracked()
        {
            var vm = await SignAsync("SN-T200", "EXT0200", 5000);

            List<Msg_Action> messages = await vm.CreateRecord();

            // The refusal comes back as the only message, and no tracked item is left under the
            // ID.
            Assert.StartsWith("Cannot add Exit Sign.Total Activity for the box would be", messages.Single().Message);
            Assert.Empty(await Stores.TrackingidStore.GetTrackingID("EXT0200"));
        }
    }
}
