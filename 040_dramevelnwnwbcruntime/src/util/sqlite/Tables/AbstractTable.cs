/*
 * Base for the tables of the local database. A subclass supplies the table name, the column
 * definitions and the name of its timestamp column, which holds ticks. From these the base builds
 * the CREATE statement, the retention count and delete, a schema lookup and a JSON export. Each
 * runs on a connection passed in or opened through the SqliteWrapper the table was given.
 * CountExpired and DeleteExpired share Execute, which binds the cutoff as ticks.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Threading.Tasks;
using System.Web.Script.Serialization;
using Microsoft.Data.Sqlite;

namespace dramevel.nw.nwbc.util.sqlite.Tables
{
    /// <summary>A table of the local database: its name, its columns and the column with the time of each record.</summary>
    public abstract class AbstractTable
    {
        protected AbstractTable(SqliteWrapper database)
        {
            Database = database;
        }

        protected SqliteWrapper Database { get; }

        public abstract string Table { get; }

        /// <summary>The column definitions of the CREATE statement.</summary>
        protected abstract string ColumnDefinitions { get; }

        /// <summary>The column that holds the time of a record (ticks), for the clean-up.</summary>
        protected abstract string TimestampColumn { get; }

        /// <summary>The column names, comma-separated.</summary>
        public string ColumnsList => string.Join(",", ColumnDefinitions.Split(',').Select(c => c.Trim().Split(' ')[0]));

        /// <summary>
        /// Called by SqliteWrapper while it registers the table.
        /// </summary>
        internal void Create(SqliteConnection connection)
        {
            using (SqliteCommand command = connection.CreateCommand())
            {
                // The name and column definitions are concatenated rather than bound, since SQL
                // parameters cannot name tables or columns.
                command.CommandText = "CREATE TABLE IF NOT EXISTS " + Table + " (" + ColumnDefinitions + ")";
                command.ExecuteNonQuery();
            }
        }

        /// <summary>The CREATE statement the database holds for the table.</summary>
        public string GetTableSchemaFromDb()
        {
            using (SqliteConnection connection = Database.Open(true))
            using (SqliteCommand command = connection.CreateCommand())
            {
                // Returns null when sqlite_master has no such table, because the missing scalar
                // becomes null through the as cast.
                command.CommandText = "SELECT sql FROM sqlite_master WHERE type = 'table' AND name = $name";
                command.Parameters.AddWithValue("$name", Table);
                return command.ExecuteScalar() as string;
            }
        }

        /// <summary>All records as a JSON array of objects (column name to value).</summary>
        public Task<string> ExportTableToJson() =>
            Task.Run(() =>
            {
                var rows = new List<Dictionary<string, object>>();
                using (SqliteConnection connection = Database.Open(true))
                using (SqliteCommand command = connection.CreateCommand())
                {
                    command.CommandText = "SELECT * FROM " + Table;
                    using (SqliteDataReader reader = command.ExecuteReader())
                    {
                        while (reader.Read())
                        {
                            var row = new Dictionary<string, object>();
                            for (int i = 0; i < reader.FieldCount; i++)
                            {
                                // Database nulls become null, so the serializer writes JSON null.
                                row[reader.GetName(i)] = reader.IsDBNull(i) ? null : reader.GetValue(i);
                            }

                            rows.Add(row);
                        }
                    }
                }

                // The whole table is held in memory before it is serialized.
                return new JavaScriptSerializer().Serialize(rows);
            });

        /// <summary>
        /// COUNT(*) comes back as a 64-bit integer and is converted to int.
        /// </summary>
        internal int CountExpired(SqliteConnection connection, DateTime before) =>
            Convert.ToInt32(Execute(connection, "SELECT COUNT(*) FROM " + Table + " WHERE " + TimestampColumn + " < $before", before, true));

        /// <summary>
        /// ExecuteNonQuery returns the number of rows deleted.
        /// </summary>
        internal int DeleteExpired(SqliteConnection connection, DateTime before) =>
            Convert.ToInt32(Execute(connection, "DELETE FROM " + Table + " WHERE " + TimestampColumn + " < $before", before, false));

        private static object Execute(SqliteConnection connection, string sql, DateTime before, bool scalar)
        {
            using (SqliteCommand command = connection.CreateCommand())
            {
                command.CommandText = sql;
                command.Parameters.AddWithValue("$before", before.Ticks);
                // $before is the cutoff in ticks, matching what the timestamp column holds.
                return scalar ? command.ExecuteScalar() : command.ExecuteNonQuery();
            }
        }
    }
}
