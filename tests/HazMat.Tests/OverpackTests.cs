/*
 * Packs DR000103 into PL000201 through the Overpack view model, syncs, and checks InUnit and
 * TopUnit locally and on the server. It then reopens the target, removes the drum, and checks that
 * InUnit is cleared on both sides. The second test covers an unknown target, an unknown unit
 * added, and a unit packed into itself. The helpers start commands that run in the background and
 * poll the view model, because Execute returns before the work ends.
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
    /// <summary>Overpack (HZ1049) through its view model, as its two tabs and Done call it.</summary>
    public class OverpackTests
    {
        static async Task<OverpackViewModel> OpenAsync(string intoUnit)
        {
            await TestSetup.StartAsync();
            HazMat.Host.Program.Register();
            ViewModelBase.Init();
            await Stores.StorageUnitStore.GetItemsAsync(true);
            var vm = new OverpackViewModel(null, new List<HZP_MobileMenusAppletDetails>());
            vm.IntoUnit = intoUnit;
            vm.LoadStorageUntisCommand.Execute(false);
            // Waits while the load is busy: up to 100 checks at 50 ms, about five seconds.
            for (int i = 0; i < 100 && vm.IsBusy; i++)
                await Task.Delay(50);
            return vm;
        }

        static async Task AddAsync(OverpackViewModel vm, string unit)
        {
            int before = vm.AddedStorageUnits.Count;
            vm.AddStorageUnitCommand.Execute(unit);
            // Stops waiting once the list grows or NoSourceFound is set, so an unknown unit ends
            // the wait early instead of timing out.
            for (int i = 0; i < 100 && vm.AddedStorageUnits.Count == before && !vm.NoSourceFound; i++)
                await Task.Delay(50);
        }

        static async Task<string> InUnitAsync(string unit)
        {
            // Single throws unless exactly one local unit has this ID.
            return (await Stores.StorageUnitStore.GetStorageUnitsByUnit(false, unit)).Single().HZ_InUnit;
        }

        [Fact]
        public async Task UnitPackedIntoTheTargetReachesTheBackEndAndComesOutAgain()
        {
            var vm = await OpenAsync("PL000201");
            Assert.Equal("PL000201", vm.Value_UnitID);
            await AddAsync(vm, "DR000103");

            List<Msg_Action> packed = await vm.OverPack();
            // OverPack changes the local rows; this sync pushes them before the server is checked.
            Assert.True(await Stores.StorageUnitStore.SyncAsync());

            Assert.Equal("All Units Packed Successfully", packed.Single().Message);
            Assert.Equal("PL000201", await InUnitAsync("DR000103"));
            // A unit packed straight into a pallet gets the pallet as both its InUnit and its
            // TopUnit.
            Assert.Contains(await ServerRows("HZP_Storage_Units"), r => (string)r["HZ_Unit"] == "DR000103" && (string)r["HZ_InUnit"] == "PL000201" && (string)r["HZ_TopUnit"] == "PL000201");

            // Reopening loads the target's current contents into StorageUnits, so the drum can be
            // removed and OverPack run again.
            vm = await OpenAsync("PL000201");
            Assert.Contains(vm.StorageUnits, u => u.HZ_Unit == "DR000103");
            vm.RemoveStorageUnitCommand.Execute(vm.StorageUnits.Single(u => u.HZ_Unit == "DR000103"));
            List<Msg_Action> removed = await vm.OverPack();
            Assert.True(await Stores.StorageUnitStore.SyncAsync());

            Assert.Equal("All Units Packed Successfully", removed.Single().Message);
            Assert.Null(await InUnitAsync("DR000103"));
            // On the server the cleared InUnit is a JSON null, not an empty string.
            Assert.Contains(await ServerRows("HZP_Storage_Units"), r => (string)r["HZ_Unit"] == "DR000103" && r["HZ_InUnit"].Type == JTokenType.Null);
        }

        [Fact]
        public async Task UnknownUnitsAndAUnitIntoItselfChangeNothing()
        {
            // An unknown target is flagged while the view model loads, before any unit is added.
            var vm = await OpenAsync("NOSUCHUNIT");
            Assert.True(vm.NoSourceFound);
            Assert.Equal("Storage Unit does not exist", vm.NoSourceFoundMessage);

            vm = await OpenAsync("PL000201");
            await AddAsync(vm, "NOSUCHUNIT");
            Assert.True(vm.NoSourceFound);
            Assert.Empty(vm.AddedStorageUnits);

            // Adding the target to itself is not refused here; the refusal comes from OverPack.
            await AddAsync(vm, "PL000201");
            List<Msg_Action> messages = await vm.OverPack();

            Assert.Equal("You are attempting to put unit PL000201 into itself.", messages.Single().Message);
            // The pallet's InUnit is still null, so the refused pack wrote nothing.
            Assert.Null(await InUnitAsync("PL000201"));
        }
    }
}
