using System;
using System.Collections.Generic;
using System.IO;
using System.Threading.Tasks;
using HazMat.Clients.UI;
using HazMat.DataObjects;
using HazMat.Utils.Helpers;
using Stubs.Platform;
using Xunit;
using static HazMat.Tests.TestSetup;

namespace HazMat.Tests
{
    /// <summary>
    /// Identify waste (HZ1038) as a user runs it on the text screen, against the server
    /// replacement: the seed's unit DR000901 (one tracked item of 30 KG, GPS 51.5074,-0.1278).
    /// </summary>
    public class IdentifyWasteTests
    {

        [Fact]
        public async Task UnitIsShownWithItsContentsAndItsPositionOnTheMap()
        {
            // 14 opens Identify Waste; 3 is the unit entry (1 and 2 choose unit or tracking ID);
            // 4 is the unit's GPS position, which opens the map.
            string screen = await Screen("2 DEMO", "3 demo123", "5", "?[14] Identify Waste", "14", "?== Identify Waste ==", "3 DR000901", "4");

            string shown = screen.Substring(screen.LastIndexOf("> 3 DR000901"));
            Assert.Contains("Zone: Workshop accumulation area (ACCUM1)", shown);
            Assert.Contains("Location: BAY 3", shown);
            Assert.Contains("Quantity In Unit: 30.00 kg", shown);
            Assert.Contains("[4] 51.5074,-0.1278", shown);
            Assert.Contains("00901 | 30 KG", shown);
            Assert.DoesNotContain("Shipped:", shown);
            Assert.Contains("Map (Street): pin DR000901 at 51.5074, -0.1278", screen.Substring(screen.LastIndexOf("> 4")));
        }

        [Fact]
        public async Task ShippedUnitShowsItsShippedDateAndItsItemsTheirUnitOfMeasure()
        {
            // DR000704's item 00704 carries its unit of measure only as the device writes it (HZ_OriginalUOM).
            string screen = await Screen("2 DEMO", "3 demo123", "5", "?[14] Identify Waste", "14", "?== Identify Waste ==", "3 DR000704");

            string shown = screen.Substring(screen.LastIndexOf("> 3 DR000704"));
            Assert.Contains("Shipped: 10-Jan-2025  11:00", shown);
            Assert.Contains("00704 | 20 KG", shown);
        }

        [Fact]
        public async Task UnknownUnitIsReportedAndNothingIsShown()
        {
            string screen = await Screen("2 DEMO", "3 demo123", "5", "?[14] Identify Waste", "14", "?== Identify Waste ==", "3 XX999");

            string shown = screen.Substring(screen.LastIndexOf("> 3 XX999"));
            Assert.Contains("Nothing found for: XX999", shown);
            Assert.DoesNotContain("UnitID:", shown);
        }
    }
}
