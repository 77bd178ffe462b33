// Part of the replacement for the init service and the mobile back end, written for this
// project: the kept tables. Each table is a set of JSON objects keyed by their id, kept in one
// file per table (DATA/tables/TABLE.json); the users are kept in DATA/users.json and the ID ranges
// given to devices in DATA/devices.json. On first start the data folder is filled from the seed.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text.RegularExpressions;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace HazMat.Stubs.Server
{
    public class TableStore
    {
        /// <summary>
        /// The ID types that the app issues from its own ranges (HZP_Client_NextIDs).
        /// </summary>
        static readonly string[] IDTypes = { "TrackingID", "ShipDispID", "PrintJobID", "MessageID", "PreWasteID", "UnitID", "AuditStepID", "ImageID", "AuditingID", "RecordKeyID" };
        const string Base36 = "0123456789ABCDEFGHIJKLMNOPQRSTUVWXYZ";

        static readonly Regex TableName = new Regex("^[A-Za-z_][A-Za-z0-9_]{0,99}$");

        readonly object gate = new object();
        readonly string tablesFolder;
        readonly string usersFile;
        readonly string devicesFile;
        readonly Dictionary<string, Dictionary<string, JObject>> tables = new Dictionary<string, Dictionary<string, JObject>>(StringComparer.OrdinalIgnoreCase);
        readonly Dictionary<string, string> fileNames = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
        List<JObject> users = new List<JObject>();

        public TableStore(string dataFolder, string seedFile)
        {
            tablesFolder = Path.Combine(dataFolder, "tables");
            usersFile = Path.Combine(dataFolder, "users.json");
            devicesFile = Path.Combine(dataFolder, "devices.json");

            if (!File.Exists(usersFile))
            {
                FillFromSeed(seedFile);
            }

            users = ((JArray)ReadJson(usersFile)).OfType<JObject>().ToList();
            foreach (var file in Directory.GetFiles(tablesFolder, "*.json"))
            {
                var name = Path.GetFileNameWithoutExtension(file);
                var rows = new Dictionary<string, JObject>(StringComparer.OrdinalIgnoreCase);
                foreach (var row in ((JArray)ReadJson(file)).OfType<JObject>())
                {
                    rows[(string)row["id"]] = row;
                }
                tables[name] = rows;
                fileNames[name] = name;
            }
        }

        public static bool IsTableName(string name)
        {
            return name != null && TableName.IsMatch(name);
        }

        /// <summary>
        /// Copies the seed's users and tables into the data folder. Every seeded row must have an
        /// id; a row without one stops the start, since the client keys its rows by it.
        /// </summary>
        void FillFromSeed(string seedFile)
        {
            if (!File.Exists(seedFile))
            {
                throw new FileNotFoundException("Seed file not found", seedFile);
            }
            var seed = (JObject)ReadJson(seedFile);
            Directory.CreateDirectory(tablesFolder);

            foreach (var table in ((JObject)seed["tables"]).Properties())
            {
                if (!IsTableName(table.Name))
                {
                    throw new InvalidDataException("Bad table name in seed: " + table.Name);
                }
                var rows = ((JArray)table.Value).OfType<JObject>().ToList();
                var ids = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
                foreach (var row in rows)
                {
                    var id = (string)row["id"];
                    if (string.IsNullOrWhiteSpace(id) || !ids.Add(id))
                    {
                        throw new InvalidDataException("Missing or repeated id in seed table " + table.Name);
                    }
                }
                WriteJson(Path.Combine(tablesFolder, table.Name + ".json"), new JArray(rows));
            }

            // The users file is written last, so a start that failed half way fills again.
            WriteJson(usersFile, (JArray)seed["users"]);
        }

        /// <summary>
        /// Finds a user by name, ignoring case.
        /// </summary>
        public JObject FindUser(string user)
        {
            lock (gate)
            {
                return users.FirstOrDefault(u => string.Equals(((string)u["HZ_User"])?.Trim(), user?.Trim(), StringComparison.OrdinalIgnoreCase));
            }
        }

        /// <summary>
        /// Keeps a user's site and zone, which the next sign-in answers.
        /// </summary>
        public void SetUserLocation(JObject user, string site, string zone)
        {
            lock (gate)
            {
                user["HZ_Site"] = site;
                user["HZ_Zone"] = zone;
                WriteJson(usersFile, new JArray(users));
            }
        }

        public bool IsInstallationCode(string code)
        {
            if (string.IsNullOrEmpty(code))
            {
                return false;
            }
            lock (gate)
            {
                return users.Any(u => (string)u["HZ_InstallationCode"] == code);
            }
        }

        /// <summary>
        /// The app makes its IDs (tracked items, units, shipments...) on the device from ranges
        /// that the back end gives it in HZP_Client_NextIDs, keyed by the device id. A device seen
        /// for the first time gets range number N (the Nth device): for each ID type, base-36
        /// values N000 to NZZZ, five characters wide. The seed's own IDs lie in range 0.
        /// </summary>
        public void GiveDeviceIDs(string device, string installationCode)
        {
            if (string.IsNullOrWhiteSpace(device))
            {
                return;
            }
            lock (gate)
            {
                var devices = File.Exists(devicesFile) ? (JObject)ReadJson(devicesFile) : new JObject();
                if (devices[device] != null || devices.Count >= 36 * 36 - 1)
                {
                    return;
                }
                var range = devices.Count + 1;
                var start = Base36[range / 36].ToString() + Base36[range % 36];
                var rows = Rows("HZP_Client_NextIDs");
                foreach (var type in IDTypes)
                {
                    var id = Guid.NewGuid().ToString().ToUpper();
                    rows[id] = new JObject
                    {
                        ["id"] = id,
                        ["HZ_InstallationCode"] = installationCode,
                        ["HZ_Client"] = device,
                        ["HZ_Seq"] = 1,
                        ["HZ_NextIDType"] = type,
                        ["HZ_NextID"] = start + "000",
                        ["HZ_LastID"] = start + "ZZZ"
                    };
                }
                Save("HZP_Client_NextIDs");
                devices[device] = range;
                WriteJson(devicesFile, devices);
            }
        }

        public JArray GetAll(string table)
        {
            lock (gate)
            {
                Dictionary<string, JObject> rows;
                if (!tables.TryGetValue(table, out rows))
                {
                    return new JArray();
                }
                return new JArray(rows.Values.Select(r => r.DeepClone()));
            }
        }

        /// <summary>
        /// Inserts the row, or replaces the row with the same id. A row without an id gets a new
        /// upper-case GUID, as the app makes them.
        /// </summary>
        public JObject Upsert(string table, JObject row)
        {
            lock (gate)
            {
                var id = (string)row["id"];
                if (string.IsNullOrWhiteSpace(id))
                {
                    id = Guid.NewGuid().ToString().ToUpper();
                    row["id"] = id;
                }
                var rows = Rows(table);
                rows[id] = (JObject)row.DeepClone();
                Save(table);
                return (JObject)rows[id].DeepClone();
            }
        }

        /// <summary>
        /// Merges the given properties into the row; a property sent as null becomes null. The
        /// id stays as it is. Returns null when the id is unknown.
        /// </summary>
        public JObject Merge(string table, string id, JObject changes)
        {
            lock (gate)
            {
                Dictionary<string, JObject> rows;
                JObject row;
                if (!tables.TryGetValue(table, out rows) || !rows.TryGetValue(id, out row))
                {
                    return null;
                }
                var keptId = row["id"];
                row.Merge(changes, new JsonMergeSettings
                {
                    MergeArrayHandling = MergeArrayHandling.Replace,
                    MergeNullValueHandling = MergeNullValueHandling.Merge
                });
                row["id"] = keptId;
                Save(table);
                return (JObject)row.DeepClone();
            }
        }

        public bool Delete(string table, string id)
        {
            lock (gate)
            {
                Dictionary<string, JObject> rows;
                if (!tables.TryGetValue(table, out rows) || !rows.Remove(id))
                {
                    return false;
                }
                Save(table);
                return true;
            }
        }

        Dictionary<string, JObject> Rows(string table)
        {
            Dictionary<string, JObject> rows;
            if (!tables.TryGetValue(table, out rows))
            {
                rows = new Dictionary<string, JObject>(StringComparer.OrdinalIgnoreCase);
                tables[table] = rows;
                fileNames[table] = table;
            }
            return rows;
        }

        void Save(string table)
        {
            WriteJson(Path.Combine(tablesFolder, fileNames[table] + ".json"), new JArray(tables[table].Values));
        }

        /// <summary>
        /// Reads JSON leaving dates and numbers as they were written, so a row comes back out as
        /// it went in. Comments are allowed (the seed has one at its top).
        /// </summary>
        public static JToken ReadJson(string file)
        {
            using (var reader = new JsonTextReader(new StreamReader(file)))
            {
                return ReadJson(reader);
            }
        }

        public static JToken ReadJson(JsonTextReader reader)
        {
            reader.DateParseHandling = DateParseHandling.None;
            reader.FloatParseHandling = FloatParseHandling.Decimal;
            return JToken.ReadFrom(reader, new JsonLoadSettings { CommentHandling = CommentHandling.Ignore });
        }

        /// <summary>
        /// Writes to a new file and then moves it over the old one, so a stop part way through
        /// never leaves half a table.
        /// </summary>
        static void WriteJson(string file, JToken value)
        {
            var temp = file + ".tmp";
            File.WriteAllText(temp, value.ToString(Formatting.Indented));
            File.Move(temp, file, true);
        }
    }
}
