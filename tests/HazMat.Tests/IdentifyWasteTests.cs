using System;
using System.Collections.Generic;
using System.IO;
using System.Threading.Tasks;
using HazMat.Clients.UI;
using HazMat.DataObjects;
using HazMat.Utils.Helpers;
using Stubs.Platform;
using Xunit;

namespace HazMat.Tests
{
    /// <summary>
    /// Identify waste (HZ1038) as a user runs it on the text screen, against the server
    /// replacement: the seed's unit DR000901 (one tracked item of 30 KG, GPS 51.5074,-0.1278).
    /// </summary>
    public class IdentifyWasteTests
    {
        /// <summary>
        /// Runs App on the text screen with one line of input a step; gives what it showed. A line
        /// "?text" types nothing: it shows the screen again until the screen shows text (a sync
        /// before the next page can outlast the screen's quiet time), at most a minute.
        /// </summary>
        internal static async Task<string> Run(params string[] lines)
        {
            await TestSetup.StartAsync();
            Settings.InitURL = TestSetup.ServerUrl;
            HazMat.Host.Program.Register();
            HZT_Users user = Globals.user;
            var output = new StringWriter();
            try
            {
                TextScreen.Run(new App(), new WaitingReader(lines, output), output);
            }
            finally
            {
                Globals.user = user;
            }
            return output.ToString();
        }

        class WaitingReader : TextReader
        {
            readonly Queue<string> lines;
            readonly StringWriter output;
            int shownFrom;
            DateTime waitEnds = DateTime.MaxValue;

            public WaitingReader(IEnumerable<string> lines, StringWriter output)
            {
                this.lines = new Queue<string>(lines);
                this.output = output;
            }

            public override string ReadLine()
            {
                while (lines.Count > 0 && lines.Peek().StartsWith("?"))
                {
                    if (waitEnds == DateTime.MaxValue)
                        waitEnds = DateTime.Now.AddMinutes(1);
                    string shown = output.ToString();
                    if (!shown.Substring(shownFrom).Contains(lines.Peek().Substring(1)) && DateTime.Now < waitEnds)
                    {
                        shownFrom = shown.Length;
                        return "r";
                    }
                    lines.Dequeue();
                    waitEnds = DateTime.MaxValue;
                }
                shownFrom = output.ToString().Length;
                return lines.Count > 0 ? lines.Dequeue() : null;
            }
        }

        [Fact]
        public async Task UnitIsShownWithItsContentsAndItsPositionOnTheMap()
        {
            // 14 opens Identify Waste; 3 is the unit entry (1 and 2 choose unit or tracking ID);
            // 4 is the unit's GPS position, which opens the map.
            string screen = await Run("2 DEMO", "3 demo123", "5", "?[14] Identify Waste", "14", "?== Identify Waste ==", "3 DR000901", "4");

            string shown = screen.Substring(screen.LastIndexOf("> 3 DR000901"));
            Assert.Contains("Zone: Workshop accumulation area (ACCUM1)", shown);
            Assert.Contains("Location: BAY 3", shown);
            Assert.Contains("Quantity In Unit: 30.00 kg", shown);
            Assert.Contains("[4] 51.5074,-0.1278", shown);
            Assert.Contains("00901 | 30 KG", shown);
            Assert.Contains("Map (Street): pin DR000901 at 51.5074, -0.1278", screen.Substring(screen.LastIndexOf("> 4")));
        }

        [Fact]
        public async Task UnknownUnitIsReportedAndNothingIsShown()
        {
            string screen = await Run("2 DEMO", "3 demo123", "5", "?[14] Identify Waste", "14", "?== Identify Waste ==", "3 XX999");

            string shown = screen.Substring(screen.LastIndexOf("> 3 XX999"));
            Assert.Contains("Nothing found for: XX999", shown);
            Assert.DoesNotContain("UnitID:", shown);
        }
    }
}
