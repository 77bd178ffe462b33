/*
 * Tests open ReprintLabelViewModel with one menu's applet parameters, then set the printer and
 * label count as the page would. Labels go through the host's FilePrinter, which writes to a file
 * chosen by the printer's MAC address. Each test records that file's length first and looks only
 * past it, so labels printed earlier in the run don't count.
 */
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using HazMat.Clients.Portable;
using HazMat.DataStore.Abstractions;
using HazMat.Host;
using Xamarin.Forms;
using Xunit;
using static HazMat.Tests.TestSetup;

namespace HazMat.Tests
{
    /// <summary>Reprint label (HZ1030) through its view model, as its page runs it.</summary>
    public class ReprintLabelTests
    {
        static async Task<ReprintLabelViewModel> OpenAsync(string menu)
        {
            await NewUnitTests.SyncedAsync();
            // With false, the Reprint Label details are read from the local store for the given
            // menu, so the label type depends on which menu is passed.
            var appParams = (await Stores.MobileMenusAppletDetailsStore.GetMobileMenusAppletDetailsByApp(false, menu, "Reprint Label")).ToList();
            var vm = new ReprintLabelViewModel(null, appParams);
            await vm.ExecuteLoadAllCommandAsync();
            // As the page's ValidateTheParameters sets them.
            await vm.setStorageUnitPrinterByString(vm.reprintLabel.gsPrinterToUse);
            vm.NumberOfUnitLabels = vm.reprintLabel.giParamNumOfUnitLabels;
            return vm;
        }

        [Fact]
        public async Task UnitLabelIsPrintedAgainInTheAppletsLabelType()
        {
            // The Utilities applet prints the external label, classified by the highest hazard.
            var vm = await OpenAsync("Utilities");
            string file = FilePrinter.FileFor(vm.StorageUnitPrinter.HZ_MacAddress);
            int before = File.Exists(file) ? File.ReadAllText(file).Length : 0;

            Assert.True(await vm.setStorageUnitByString("DR000101"));
            Assert.Equal(0, (await vm.PrintLabels(vm.StorageUnit)).Type);

            // Substring(before) keeps only what this print appended.
            string label = File.ReadAllText(file).Substring(before);
            Assert.Contains("PT \"HAZARDOUS WASTE\"", label);
            Assert.Contains("PT \"UNIT DR000101\"", label);
        }

        [Fact]
        public async Task UnknownUnitIsNotTakenForPrinting()
        {
            var vm = await OpenAsync("MAIN");
            string file = FilePrinter.FileFor(vm.StorageUnitPrinter.HZ_MacAddress);
            int before = File.Exists(file) ? File.ReadAllText(file).Length : 0;

            // For an unknown unit the setter returns false and leaves StorageUnitObject null.
            Assert.False(await vm.setStorageUnitByString("NOSUCHUNIT"));
            Assert.Null(vm.StorageUnitObject);
            Assert.StartsWith("Print Issue - No Container record was found", (await vm.PrintLabels("NOSUCHUNIT")).Message);
            // An unchanged file length shows the refused print wrote nothing.
            Assert.Equal(before, File.Exists(file) ? File.ReadAllText(file).Length : 0);
        }
    }
}
