// Stand-in for the Azure Mobile Apps client's SQLite store (not served by any registry), written
// for this project. Each defined type gets a table named after the type, made by sqlite-net's
// own mapping (one column per public settable property, primary key id), so other code can read
// the same file with sqlite-net. DateTime values are stored as Unix epoch seconds, so SQLite's
// datetime(col, 'unixepoch') reads them. The changes not yet sent to the back end are kept in
// the table __PendingOperations.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using SQLite;

namespace Microsoft.WindowsAzure.MobileServices.SQLiteStore
{
    public class MobileServiceSQLiteStore
    {
        static readonly DateTime UnixEpoch = new DateTime(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc);

        readonly string path;
        readonly List<Type> types = new List<Type>();
        readonly Dictionary<Type, LocalTable> tables = new Dictionary<Type, LocalTable>();
        readonly object gate = new object();
        SQLiteConnection connection;

        public MobileServiceSQLiteStore(string fileName)
        {
            path = ResolvePath(fileName);
        }

        /// <summary>
        /// A rooted path is used as it is. A relative one goes in the folder $HAZMAT_DATA when
        /// that is set, else HazMat under the user's local application data; the folder is
        /// created when missing.
        /// </summary>
        public static string ResolvePath(string fileName)
        {
            if (Path.IsPathRooted(fileName))
            {
                return fileName;
            }

            string folder = Environment.GetEnvironmentVariable("HAZMAT_DATA");
            if (string.IsNullOrEmpty(folder))
            {
                folder = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData, Environment.SpecialFolderOption.Create), "HazMat");
            }
            Directory.CreateDirectory(folder);
            return Path.Combine(folder, fileName);
        }

        /// <summary>
        /// Every table has to be defined before the sync context is initialized with the store.
        /// </summary>
        public void DefineTable<T>()
        {
            lock (gate)
            {
                if (connection != null)
                {
                    throw new InvalidOperationException("Tables must be defined before the sync context is initialized.");
                }
                if (!types.Contains(typeof(T)))
                {
                    types.Add(typeof(T));
                }
            }
        }

        /// <summary>
        /// Opens the file and creates the tables, or adds the columns that are missing.
        /// </summary>
        internal void Initialize()
        {
            lock (gate)
            {
                if (connection != null)
                {
                    return;
                }

                SQLiteConnection conn = new SQLiteConnection(path, true);
                try
                {
                    conn.BusyTimeout = TimeSpan.FromSeconds(10);
                    conn.CreateTable<PendingOperation>();
                    foreach (Type type in types)
                    {
                        conn.CreateTable(type, CreateFlags.ImplicitPK);
                        tables[type] = new LocalTable(conn.GetMapping(type, CreateFlags.ImplicitPK));
                    }
                }
                catch
                {
                    conn.Dispose();
                    throw;
                }
                connection = conn;
            }
        }

        internal List<T> ReadAll<T>()
        {
            lock (gate)
            {
                LocalTable table = Defined(typeof(T));
                return Read(table, table.Select).Cast<T>().ToList();
            }
        }

        internal T Lookup<T>(string id)
        {
            lock (gate)
            {
                LocalTable table = Defined(typeof(T));
                return Read(table, table.Select + " WHERE " + Quote(table.Mapping.PK.Name) + " = ?", id).Cast<T>().FirstOrDefault();
            }
        }

        /// <summary>
        /// Writes the item's row, or removes it for a delete, and queues the change for the back
        /// end, both in one transaction.
        /// </summary>
        internal void Change<T>(T item, string kind, string json)
        {
            lock (gate)
            {
                LocalTable table = Defined(typeof(T));
                string id = (string)table.Mapping.PK.GetValue(item);
                connection.RunInTransaction(() =>
                {
                    if (kind == PendingOperation.Delete)
                    {
                        connection.Execute("DELETE FROM " + Quote(table.Mapping.TableName) + " WHERE " + Quote(table.Mapping.PK.Name) + " = ?", id);
                    }
                    else
                    {
                        Write(table, item);
                    }
                    connection.Insert(new PendingOperation { TableName = table.Mapping.TableName, ItemId = id, Kind = kind, Item = json });
                });
            }
        }

        /// <summary>
        /// Inserts or replaces rows that came from the back end. Nothing is queued for them.
        /// </summary>
        internal void Merge<T>(IEnumerable<T> items)
        {
            lock (gate)
            {
                LocalTable table = Defined(typeof(T));
                connection.RunInTransaction(() =>
                {
                    foreach (T item in items)
                    {
                        Write(table, item);
                    }
                });
            }
        }

        /// <summary>
        /// Removes the given rows, or every row when ids is null, with their queued changes. The
        /// back end is not told.
        /// </summary>
        internal void Purge<T>(IEnumerable<string> ids)
        {
            lock (gate)
            {
                LocalTable table = Defined(typeof(T));
                string name = table.Mapping.TableName;
                connection.RunInTransaction(() =>
                {
                    if (ids == null)
                    {
                        connection.Execute("DELETE FROM " + Quote(name));
                        connection.Execute("DELETE FROM " + Quote(PendingOperation.OperationsTable) + " WHERE TableName = ?", name);
                        return;
                    }
                    foreach (string id in ids)
                    {
                        connection.Execute("DELETE FROM " + Quote(name) + " WHERE " + Quote(table.Mapping.PK.Name) + " = ?", id);
                        connection.Execute("DELETE FROM " + Quote(PendingOperation.OperationsTable) + " WHERE TableName = ? AND ItemId = ?", name, id);
                    }
                });
            }
        }

        internal PendingOperation NextOperation()
        {
            lock (gate)
            {
                CheckOpen();
                return connection.Table<PendingOperation>().OrderBy(o => o.Sequence).FirstOrDefault();
            }
        }

        internal void RemoveOperation(PendingOperation operation)
        {
            lock (gate)
            {
                CheckOpen();
                connection.Delete(operation);
            }
        }

        internal long CountOperations()
        {
            lock (gate)
            {
                CheckOpen();
                return connection.Table<PendingOperation>().Count();
            }
        }

        void CheckOpen()
        {
            if (connection == null)
            {
                throw new InvalidOperationException("The sync context has not been initialized with this store.");
            }
        }

        LocalTable Defined(Type type)
        {
            CheckOpen();
            LocalTable table;
            if (!tables.TryGetValue(type, out table))
            {
                throw new InvalidOperationException("Table " + type.Name + " is not defined in the store.");
            }
            return table;
        }

        List<object> Read(LocalTable table, string sql, params object[] args)
        {
            List<object> rows = connection.Query(table.Mapping, sql, args);
            // sqlite-net gives the ticks read by the SELECT as DateTime without a kind; they are UTC.
            foreach (object row in rows)
            {
                foreach (TableMapping.Column column in table.Dates)
                {
                    object value = column.GetValue(row);
                    if (value != null)
                    {
                        column.SetValue(row, DateTime.SpecifyKind((DateTime)value, DateTimeKind.Utc));
                    }
                }
            }
            return rows;
        }

        void Write(LocalTable table, object item)
        {
            object[] values = new object[table.Mapping.Columns.Length];
            for (int i = 0; i < values.Length; i++)
            {
                TableMapping.Column column = table.Mapping.Columns[i];
                object value = column.GetValue(item);
                values[i] = value is DateTime ? (object)ToUnixSeconds((DateTime)value) : value;
            }
            connection.Execute(table.Insert, values);
        }

        /// <summary>
        /// Seconds since 1970-01-01 UTC, cut to the millisecond (so DateTime.MaxValue still reads
        /// back). A local time is turned into UTC first; a time of no stated kind is taken as UTC.
        /// </summary>
        static double ToUnixSeconds(DateTime value)
        {
            if (value.Kind == DateTimeKind.Local)
            {
                value = value.ToUniversalTime();
            }
            long ticks = value.Ticks - value.Ticks % TimeSpan.TicksPerMillisecond;
            return (ticks - UnixEpoch.Ticks) / TimeSpan.TicksPerMillisecond / 1000.0;
        }

        internal static string Quote(string name)
        {
            return "\"" + name.Replace("\"", "\"\"") + "\"";
        }

        /// <summary>
        /// A defined table's sqlite-net mapping with its SELECT and INSERT OR REPLACE statements.
        /// The SELECT turns the epoch seconds of DateTime columns back into .NET ticks, which is
        /// what sqlite-net reads a DateTime from.
        /// </summary>
        class LocalTable
        {
            internal LocalTable(TableMapping mapping)
            {
                Mapping = mapping;
                Dates = mapping.Columns.Where(c => c.ColumnType == typeof(DateTime)).ToArray();

                List<string> names = new List<string>();
                List<string> reads = new List<string>();
                foreach (TableMapping.Column column in mapping.Columns)
                {
                    string name = Quote(column.Name);
                    names.Add(name);
                    reads.Add(Dates.Contains(column)
                        ? "CAST(round(" + name + " * 1000) AS INTEGER) * " + TimeSpan.TicksPerMillisecond + " + " + UnixEpoch.Ticks + " AS " + name
                        : name);
                }
                Select = "SELECT " + string.Join(", ", reads) + " FROM " + Quote(mapping.TableName);
                Insert = "INSERT OR REPLACE INTO " + Quote(mapping.TableName) + " (" + string.Join(", ", names) + ") VALUES ("
                    + string.Join(", ", names.Select(n => "?")) + ")";
            }

            internal TableMapping Mapping { get; private set; }

            internal TableMapping.Column[] Dates { get; private set; }

            internal string Select { get; private set; }

            internal string Insert { get; private set; }
        }
    }

    /// <summary>
    /// One change made here and not yet accepted by the back end, oldest first by Sequence.
    /// </summary>
    [Table(PendingOperation.OperationsTable)]
    internal class PendingOperation
    {
        internal const string OperationsTable = "__PendingOperations";
        internal const string Insert = "insert";
        internal const string Update = "update";
        internal const string Delete = "delete";

        [PrimaryKey, AutoIncrement]
        public long Sequence { get; set; }

        public string TableName { get; set; }

        public string ItemId { get; set; }

        public string Kind { get; set; }

        public string Item { get; set; }
    }
}
