/*
 * Supplies the History table's name, column schema and time stamp column to AbstractTable, which
 * works on them through the given SqliteWrapper.
 */
namespace dramevel.nw.nwbc.util.sqlite.Tables
{
    /// <summary>The visited pages and transactions, newest by <c>Timestamp</c> (ticks of local time).</summary>
    public class HistoryTable : AbstractTable
    {
        public const string NAME = "History";

        public HistoryTable(SqliteWrapper database) : base(database)
        {
        }

        public override string Table => NAME;

        /// <summary>
        /// With AUTOINCREMENT, SQLite fills Id itself and never reuses an id.
        /// </summary>
        protected override string ColumnDefinitions =>
            "Id INTEGER PRIMARY KEY AUTOINCREMENT, Title TEXT, Url TEXT, Type TEXT, SystemInfo TEXT, PostBody TEXT, FavIconPath TEXT, FavIconBase64 TEXT, Timestamp INTEGER";

        protected override string TimestampColumn => "Timestamp";
    }
}
