/*
 * Holds the path of the program's SQLite database file and hands out new connections to it.
 * Constructing a wrapper creates the folder and registers the known tables by name. It also runs
 * each table's CREATE TABLE IF NOT EXISTS, so the file and schema exist before the first query.
 * Callers dispose the connections they open. The clean-up methods run the timestamp-based count
 * and delete of every registered table.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Text;
using System.Threading.Tasks;
using dramevel.nw.nwbc.config;
using dramevel.nw.nwbc.util.sqlite.Tables;
using dramevel.nw.nwbc.util.trace;
using Microsoft.Data.Sqlite;

namespace dramevel.nw.nwbc.util.sqlite
{
    /// <summary>
    /// The program's local database (one SQLite file in the user's folder) and its tables. The engine is the
    /// system's SQLite library.
    /// </summary>
    public class SqliteWrapper
    {
        private static SqliteWrapper _instance;

        /// <summary>
        /// Selects the SQLitePCL provider for the system's sqlite3 library; being a static
        /// constructor, it runs before any wrapper opens a connection.
        /// </summary>
        static SqliteWrapper()
        {
            SQLitePCL.raw.SetProvider(new SQLitePCL.SQLite3Provider_sqlite3());
        }

        public SqliteWrapper(string databasePath)
        {
            DatabasePath = databasePath;
            Directory.CreateDirectory(Path.GetDirectoryName(Path.GetFullPath(databasePath)));
            Tables = new Dictionary<string, AbstractTable>();
            AddTable(new HistoryTable(this));
        }

        public static string DefaultDatabasePath => Path.Combine(CfgUtil.UserFolderPath, "NwbcDatabase.db");

        public static SqliteWrapper Instance
        {
            // Created lazily on the default path at first use; the setter lets another wrapper
            // replace it for later callers.
            get => _instance ?? (_instance = new SqliteWrapper(DefaultDatabasePath));
            set => _instance = value;
        }

        public string DatabasePath { get; }

        /// <summary>The tables by name.</summary>
        public Dictionary<string, AbstractTable> Tables { get; }

        private void AddTable(AbstractTable table)
        {
            // Keyed by the table's own name, which is how HistoryManager finds the history table.
            Tables[table.Table] = table;
            using (SqliteConnection connection = Open())
            {
                // IF NOT EXISTS keeps an existing table and its rows.
                table.Create(connection);
            }
        }

        /// <summary>
        /// Returns a new open connection that the caller must dispose. ReadWriteCreate creates the
        /// file when it is missing; a read-only connection cannot write.
        /// </summary>
        public SqliteConnection Open(bool readOnly = false)
        {
            var builder = new SqliteConnectionStringBuilder
            {
                DataSource = DatabasePath,
                Mode = readOnly ? SqliteOpenMode.ReadOnly : SqliteOpenMode.ReadWriteCreate,
            };
            var connection = new SqliteConnection(builder.ToString());
            connection.Open();
            return connection;
        }

        /// <summary>Runs a query (on a read-only connection when asked) and returns its rows as a view and their count as text.</summary>
        public string TableDataView(string command, out object view, bool readOnly)
        {
            // On a SqliteException the view stays null and the message is returned in place of the
            // count, so both outcomes come back as text. Other exceptions propagate.
            view = null;
            try
            {
                using (SqliteConnection connection = Open(readOnly))
                using (SqliteCommand sqlCommand = connection.CreateCommand())
                {
                    sqlCommand.CommandText = command;
                    var table = new DataTable();
                    using (SqliteDataReader reader = sqlCommand.ExecuteReader())
                    {
                        // Loads the whole result into the DataTable before the connection closes.
                        table.Load(reader);
                    }

                    view = table.DefaultView;
                    return table.Rows.Count.ToString();
                }
            }
            catch (SqliteException e)
            {
                Log.LogException(e, "Query failed: " + command);
                return e.Message;
            }
        }

        /// <summary>How many records are older than the retention time (in days).</summary>
        public Task<int> CalculatePossibleCleanUpRecords(int retentionDays) =>
            Task.Run(() =>
            {
                int count = 0;
                using (SqliteConnection connection = Open(true))
                {
                    foreach (AbstractTable table in Tables.Values)
                    {
                        // The cutoff is now minus the retention: with retentionDays 30, a record
                        // stamped 31 days ago counts and one stamped 29 days ago does not.
                        count += table.CountExpired(connection, DateTime.Now.AddDays(-retentionDays));
                    }
                }

                return count;
            });

        /// <summary>Deletes the records older than the retention time; tells per table how many went.</summary>
        public Task<int> CleanUpRecords(int retentionDays, StringBuilder report) =>
            Task.Run(() =>
            {
                int count = 0;
                using (SqliteConnection connection = Open())
                {
                    foreach (AbstractTable table in Tables.Values)
                    {
                        int deleted = table.DeleteExpired(connection, DateTime.Now.AddDays(-retentionDays));
                        // Adds one line per table, "name: deleted"; a null report is allowed.
                        report?.AppendLine(table.Table + ": " + deleted);
                        count += deleted;
                    }
                }

                return count;
            });
    }
}
