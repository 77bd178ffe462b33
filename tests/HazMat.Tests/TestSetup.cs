using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Runtime.CompilerServices;
using System.Threading.Tasks;
using HazMat.Clients.UI;
using HazMat.DataObjects;
using HazMat.DataStore.Abstractions;
using HazMat.DataStore.Azure;
using HazMat.Utils.Helpers;
using Microsoft.WindowsAzure.MobileServices.SQLiteStore;
using Newtonsoft.Json.Linq;
using SQLite;
using Stubs.Platform;
using Xamarin.Forms;

namespace HazMat.Tests
{
    /// <summary>
    /// One run's world: settings, local files and the server replacement's data in a folder of
    /// its own, the server replacement on a free loopback port, and the seed's user signed in.
    /// </summary>
    static class TestSetup
    {
        public static readonly string Folder = Path.Combine(Path.GetTempPath(), "hazmat-tests-" + Guid.NewGuid().ToString("N"));
        public static readonly string SettingsFile = Path.Combine(Folder, "settings.json");
        public static string ServerUrl { get; private set; }

        [ModuleInitializer]
        internal static void Init()
        {
            Environment.SetEnvironmentVariable("HAZMAT_SETTINGS", SettingsFile);
            Environment.SetEnvironmentVariable("HAZMAT_DATA", Path.Combine(Folder, "device"));
        }

        public static IStoreManager Stores => DependencyService.Get<IStoreManager>();

        /// <summary>The server replacement's rows of a table.</summary>
        public static async Task<JArray> ServerRows(string table)
        {
            using (var client = new System.Net.Http.HttpClient())
            {
                client.DefaultRequestHeaders.Add("InstallationCode", "DEMO01");
                return JArray.Parse(await client.GetStringAsync(ServerUrl + "tables/" + table));
            }
        }

        /// <summary>
        /// Runs App with the host's services on the text screen, one line of input a step; gives what it showed. A line
        /// "?text" types nothing: it shows the screen again until the screen shows text (a sync
        /// before the next page can outlast the screen's quiet time), at most a minute.
        /// </summary>
        public static async Task<string> Screen(params string[] lines)
        {
            await StartAsync();
            Settings.InitURL = ServerUrl;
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

        static readonly Lazy<Task> started = new Lazy<Task>(Start);

        /// <summary>Starts the server replacement and signs the seed's user in, once.</summary>
        public static Task StartAsync() => started.Value;

        static async Task Start()
        {
            global::Stubs.Platform.ConsolePlatform.Init();
            Globals.App = new Application();
            DependencyService.Register<HazMatDLL.ISQLite, TestSQLite>();
            DependencyService.Register<IStoreManager, StoreManager>();
            DependencyService.Register<IZoneStore, ZoneStore>();
            DependencyService.Register<IZoneTypeStore, ZoneTypesStore>();
            DependencyService.Register<IDeletedRowsStore, DeletedRowsStore>();

            var listener = new TcpListener(IPAddress.Loopback, 0);
            listener.Start();
            int port = ((IPEndPoint)listener.LocalEndpoint).Port;
            listener.Stop();
            ServerUrl = $"http://127.0.0.1:{port}/";
            _ = Task.Run(() => HazMat.Stubs.Server.Program.Main(new[] { "--urls", ServerUrl, "--data", Path.Combine(Folder, "server") }));

            Globals.user = new HZT_Users { HZ_User = "DEMO", HZ_Password = "demo123", HZ_InstallationCode = "DEMO01", HZ_Site = "SITE1", HZ_Zone = "ACCUM1", HZ_SyncAddress = ServerUrl };
            using (var client = new System.Net.Http.HttpClient())
            {
                for (int i = 0; ; i++)
                {
                    try
                    {
                        await client.GetAsync(ServerUrl + "tables/HZP_Site");
                        break;
                    }
                    catch (System.Net.Http.HttpRequestException) when (i < 100)
                    {
                        await Task.Delay(100);
                    }
                }
            }
        }

        /// <summary>The local file the sync store writes, read as the host's ISQLite reads it.</summary>
        class TestSQLite : HazMatDLL.ISQLite
        {
            public SQLiteConnection GetConnection(bool Read = true)
            {
                return new SQLiteConnection(MobileServiceSQLiteStore.ResolvePath("syncstore" + Globals.user.HZ_InstallationCode + ".db"));
            }
        }
    }
}
