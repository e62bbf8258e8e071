/*
 * Stores history entries as rows of the local SQLite database and reads, filters and deletes them.
 * Each operation runs inside Task.Run on a connection of its own. Times go into the Timestamp
 * column as DateTime ticks, so range filters compare plain integers, and the app type is stored as
 * its enum name. After each successful insert or delete, the static HistoryChanged callback runs
 * on the worker thread so views can reload.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using dramevel.nw.nwbc.model.api.runtime;
using dramevel.nw.nwbc.runtime.implementation;
using dramevel.nw.nwbc.util.sqlite.Tables;
using Microsoft.Data.Sqlite;

namespace dramevel.nw.nwbc.util.sqlite.Internals
{
    /// <summary>What changed in the history.</summary>
    public enum TransactionType
    {
        INSERT,
        UPDATE,
        DELETE,
        /// <summary>Another process changed it: views read it again at once.</summary>
        Immediate,
    }

    /// <summary>The time ranges the history view offers.</summary>
    public enum HistoryDatePattern
    {
        All,
        Today,
        Yesterday,
        /// <summary>The last seven days.</summary>
        LastWeek,
        OlderThanLastWeek,
    }

    /// <summary>Writes and reads the history table of the local database.</summary>
    public static class HistoryManager
    {
        /// <summary>Called after the history changed (views subscribe to reload).</summary>
        public static Action<TransactionType> HistoryChanged;

        /// <summary>
        /// Read on every use, so a replaced SqliteWrapper.Instance applies to the next operation.
        /// </summary>
        private static SqliteWrapper Database => SqliteWrapper.Instance;

        public static Task AddHistoryItem(HistoryItem item) =>
            Task.Run(() =>
            {
                using (SqliteConnection connection = Database.Open())
                using (SqliteCommand command = connection.CreateCommand())
                {
                    // The INSERT and the SELECT run as one command; the scalar result is the rowid
                    // of the row just inserted, which is written back into item.Id.
                    command.CommandText = "INSERT INTO " + HistoryTable.NAME +
                                          " (Title, Url, Type, SystemInfo, PostBody, FavIconPath, FavIconBase64, Timestamp)" +
                                          " VALUES ($title, $url, $type, $systemInfo, $postBody, $favIconPath, $favIconBase64, $timestamp);" +
                                          " SELECT last_insert_rowid()";
                    // Null strings are bound as DBNull.Value so the column gets SQL NULL.
                    command.Parameters.AddWithValue("$title", (object)item.Title ?? DBNull.Value);
                    command.Parameters.AddWithValue("$url", (object)item.Url ?? DBNull.Value);
                    command.Parameters.AddWithValue("$type", item.Type.ToString());
                    command.Parameters.AddWithValue("$systemInfo", (object)item.SystemInfo ?? DBNull.Value);
                    command.Parameters.AddWithValue("$postBody", (object)item.PostBody ?? DBNull.Value);
                    command.Parameters.AddWithValue("$favIconPath", (object)item.FavIconPath ?? DBNull.Value);
                    command.Parameters.AddWithValue("$favIconBase64", (object)item.FavIconBase64 ?? DBNull.Value);
                    // Ticks, the same unit that GetHistory and the retention clean-up compare
                    // against.
                    command.Parameters.AddWithValue("$timestamp", item.Timestamp.Ticks);
                    item.Id = (long)command.ExecuteScalar();
                }

                // Invoked after the connection is disposed; a failed insert faults the task and
                // skips the callback.
                HistoryChanged?.Invoke(TransactionType.INSERT);
            });

        /// <summary>
        /// The entries of the time range whose title or URL contains the query (all for an empty query), newest
        /// first. Without an HTTP runtime only GUI transactions are history.
        /// </summary>
        public static Task<IList<HistoryItem>> GetHistory(HistoryDatePattern pattern, string query, bool isHttpRuntime) =>
            Task.Run<IList<HistoryItem>>(() =>
            {
                // The range is half-open (Timestamp >= from and < to) in local time. With today at
                // midnight of day D, Yesterday is [D-1, D) and LastWeek starts at D-7 with no end,
                // so it includes today. OlderThanLastWeek is everything before D-7, and All keeps
                // both extremes.
                DateTime today = DateTime.Today;
                DateTime from = DateTime.MinValue;
                DateTime to = DateTime.MaxValue;
                switch (pattern)
                {
                    case HistoryDatePattern.Today:
                        from = today;
                        break;
                    case HistoryDatePattern.Yesterday:
                        from = today.AddDays(-1);
                        to = today;
                        break;
                    case HistoryDatePattern.LastWeek:
                        from = today.AddDays(-7);
                        break;
                    case HistoryDatePattern.OlderThanLastWeek:
                        to = today.AddDays(-7);
                        break;
                }

                var items = new List<HistoryItem>();
                // Opened read-only because this only reads.
                using (SqliteConnection connection = Database.Open(true))
                using (SqliteCommand command = connection.CreateCommand())
                {
                    // An empty query matches every row through $query = ''; otherwise the title or
                    // URL must contain it. Without an HTTP runtime, only rows whose type is the
                    // SAPGUI name are returned.
                    command.CommandText = "SELECT Id, Title, Url, Type, SystemInfo, PostBody, FavIconPath, FavIconBase64, Timestamp FROM " +
                                          HistoryTable.NAME + " WHERE Timestamp >= $from AND Timestamp < $to" +
                                          " AND ($query = '' OR Title LIKE $like OR Url LIKE $like)" +
                                          (isHttpRuntime ? "" : " AND Type = $gui") +
                                          " ORDER BY Timestamp DESC";
                    command.Parameters.AddWithValue("$from", from.Ticks);
                    command.Parameters.AddWithValue("$to", to.Ticks);
                    // A null query is bound as empty, so it matches all rows, and the LIKE pattern
                    // becomes "%%".
                    command.Parameters.AddWithValue("$query", query ?? "");
                    command.Parameters.AddWithValue("$like", "%" + query + "%");
                    command.Parameters.AddWithValue("$gui", CanvasAppType.SAPGUI.ToString());
                    using (SqliteDataReader reader = command.ExecuteReader())
                    {
                        while (reader.Read())
                        {
                            // Null columns map to null, a type name that does not parse becomes
                            // None, and the ticks are turned back into a DateTime.
                            items.Add(new HistoryItem
                            {
                                Id = reader.GetInt64(0),
                                Title = reader.IsDBNull(1) ? null : reader.GetString(1),
                                Url = reader.IsDBNull(2) ? null : reader.GetString(2),
                                Type = Enum.TryParse(reader.GetString(3), out CanvasAppType type) ? type : CanvasAppType.None,
                                SystemInfo = reader.IsDBNull(4) ? null : reader.GetString(4),
                                PostBody = reader.IsDBNull(5) ? null : reader.GetString(5),
                                FavIconPath = reader.IsDBNull(6) ? null : reader.GetString(6),
                                FavIconBase64 = reader.IsDBNull(7) ? null : reader.GetString(7),
                                Timestamp = new DateTime(reader.GetInt64(8)),
                            });
                        }
                    }
                }

                return items;
            });

        /// <summary>Deletes the whole history, or (when not complete) the entries before today.</summary>
        public static Task DeleteHistory(bool complete, bool notifyOnly)
        {
            return Task.Run(() =>
            {
                // With notifyOnly the rows stay and only the DELETE notification is sent.
                if (!notifyOnly)
                {
                    using (SqliteConnection connection = Database.Open())
                    {
                        // When complete, the cutoff DateTime.MaxValue removes every row. Otherwise
                        // rows stamped before today's midnight go and today's rows stay.
                        Database.Tables[HistoryTable.NAME].DeleteExpired(connection, complete ? DateTime.MaxValue : DateTime.Today);
                    }
                }

                HistoryChanged?.Invoke(TransactionType.DELETE);
            });
        }

        public static Task DeleteHistoryItems(IList<HistoryItem> items) =>
            Task.Run(() =>
            {
                using (SqliteConnection connection = Database.Open())
                using (SqliteTransaction transaction = connection.BeginTransaction())
                {
                    // Null entries are skipped; all deletes share one transaction and are
                    // committed together.
                    foreach (HistoryItem item in items.Where(i => i != null))
                    {
                        using (SqliteCommand command = connection.CreateCommand())
                        {
                            // Microsoft.Data.Sqlite requires a command on a connection with an
                            // open transaction to be bound to that transaction.
                            command.Transaction = transaction;
                            command.CommandText = "DELETE FROM " + HistoryTable.NAME + " WHERE Id = $id";
                            command.Parameters.AddWithValue("$id", item.Id);
                            command.ExecuteNonQuery();
                        }
                    }

                    // An exception before this line disposes the transaction uncommitted: no row
                    // is deleted and the callback is not raised.
                    transaction.Commit();
                }

                HistoryChanged?.Invoke(TransactionType.DELETE);
            });
    }
}
