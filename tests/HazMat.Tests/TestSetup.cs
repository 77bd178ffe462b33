using System;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Runtime.CompilerServices;
using System.Threading.Tasks;
using HazMat.DataObjects;
using HazMat.DataStore.Abstractions;
using HazMat.DataStore.Azure;
using HazMat.Utils.Helpers;
using Microsoft.WindowsAzure.MobileServices.SQLiteStore;
using Newtonsoft.Json.Linq;
using SQLite;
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
