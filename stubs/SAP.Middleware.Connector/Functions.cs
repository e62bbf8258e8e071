// Stand-in for the RFC connector library (SAP.Middleware.Connector): repository, functions, tables and
// structures. The repository is the back-end: a caller registers a function with the tables (and plain
// export values) it answers with; Invoke hands over copies of them and keeps the import values it was given.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;

namespace SAP.Middleware.Connector
{
    public class RfcRepository
    {
        readonly Dictionary<string, Answer> functions = new Dictionary<string, Answer>();

        class Answer
        {
            public IDictionary<string, string> Values;
            public RfcTable[] Tables;
        }

        /// <summary>Registers a function that answers with the given export tables.</summary>
        public void AddFunction(string name, params RfcTable[] tables) => AddFunction(name, new Dictionary<string, string>(), tables);

        /// <summary>Registers a function that answers with the given export values and tables.</summary>
        public void AddFunction(string name, IDictionary<string, string> values, params RfcTable[] tables)
        {
            lock (functions) functions[name] = new Answer { Values = values, Tables = tables };
        }

        public IRfcFunction CreateFunction(string name)
        {
            lock (functions)
            {
                if (name == null || !functions.TryGetValue(name, out var answer))
                    throw new RfcInvalidParameterException("Function module " + name + " does not exist in the repository.");
                return new RfcFunction(name, answer.Values, answer.Tables);
            }
        }

        class RfcFunction : IRfcFunction
        {
            readonly IDictionary<string, string> answerValues;
            readonly RfcTable[] answerTables;
            readonly Dictionary<string, string> values = new Dictionary<string, string>();
            readonly Dictionary<string, RfcTable> tables = new Dictionary<string, RfcTable>();

            public RfcFunction(string name, IDictionary<string, string> answerValues, RfcTable[] answerTables)
            {
                Name = name;
                this.answerValues = answerValues;
                this.answerTables = answerTables;
            }

            public string Name { get; }

            public void SetValue(string name, object value) => values[name] = Convert.ToString(value);

            public string GetString(string name)
            {
                if (values.TryGetValue(name, out var value)) return value;
                throw new RfcInvalidParameterException("Parameter " + name + " of " + Name + " is not set.");
            }

            public bool IsParameterActive(string name) => values.ContainsKey(name) || tables.ContainsKey(name);

            public IRfcTable GetTable(string name)
            {
                // Any name gives a table, made empty on first request, whereas the real function
                // throws for a table its metadata lacks.
                if (!tables.TryGetValue(name, out var table)) tables[name] = table = new RfcTable(name);
                return table;
            }

            public void Invoke(RfcDestination destination)
            {
                // The destination argument is ignored and nothing is sent: the values and copies
                // of the tables registered with AddFunction overwrite what was set, where the real
                // Invoke calls the back-end.
                foreach (var v in answerValues) values[v.Key] = v.Value;
                foreach (var t in answerTables) tables[t.Name] = t.Copy();
            }
        }
    }

    public interface IRfcFunction
    {
        string Name { get; }
        void SetValue(string name, object value);
        string GetString(string name);
        bool IsParameterActive(string name);
        IRfcTable GetTable(string name);
        void Invoke(RfcDestination destination);
    }

    public interface IRfcStructure
    {
        int Count { get; }
        string GetString(string name);
        char GetChar(string name);
        void SetValue(string name, object value);
    }

    public interface IRfcTable : IEnumerable<IRfcStructure>
    {
        string Name { get; }
        int RowCount { get; }
        IRfcStructure this[int index] { get; }
        void Append();
        void SetValue(string name, object value);
    }

    /// <summary>A table of rows over named columns; a table made without columns takes them from SetValue.</summary>
    public class RfcTable : IRfcTable
    {
        readonly List<string> columns;
        readonly List<RfcStructure> rows = new List<RfcStructure>();

        public RfcTable(string name, params string[] columns)
        {
            Name = name;
            this.columns = columns.ToList();
        }

        public string Name { get; }
        public int RowCount => rows.Count;
        public IRfcStructure this[int index] => rows[index];

        /// <summary>Adds a row with the given column values in column order.</summary>
        public RfcTable AddRow(params string[] values)
        {
            if (values.Length > columns.Count) throw new RfcInvalidParameterException("Table " + Name + " has " + columns.Count + " columns.");
            Append();
            for (int i = 0; i < values.Length; i++) SetValue(columns[i], values[i]);
            return this;
        }

        public void Append() => rows.Add(new RfcStructure(this));

        public void SetValue(string name, object value)
        {
            if (rows.Count == 0) throw new RfcInvalidStateException("Table " + Name + " has no row.");
            // Always writes to the last row, whereas the real table writes to its current row,
            // which Append moves to the new row but a caller can also move through CurrentIndex.
            rows[rows.Count - 1].SetValue(name, value);
        }

        internal RfcTable Copy()
        {
            var copy = new RfcTable(Name, columns.ToArray());
            foreach (var row in rows) copy.rows.Add(row.CopyTo(copy));
            return copy;
        }

        internal int IndexOf(string column, bool add)
        {
            int i = columns.IndexOf(column);
            if (i < 0 && add)
            {
                columns.Add(column);
                i = columns.Count - 1;
            }
            if (i < 0) throw new RfcInvalidParameterException("Table " + Name + " has no field " + column + ".");
            return i;
        }

        internal int ColumnCount => columns.Count;

        public IEnumerator<IRfcStructure> GetEnumerator() => rows.Cast<IRfcStructure>().GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }

    public class RfcStructure : IRfcStructure
    {
        readonly RfcTable table;
        readonly Dictionary<int, string> values = new Dictionary<int, string>();

        internal RfcStructure(RfcTable table) => this.table = table;

        public int Count => table.ColumnCount;

        public string GetString(string name) =>
            values.TryGetValue(table.IndexOf(name, false), out var v) ? v : string.Empty;

        /// <summary>A one-character field; an initial field reads as a blank.</summary>
        public char GetChar(string name)
        {
            var s = GetString(name);
            return s.Length == 0 ? ' ' : s[0];
        }

        /// <summary>
        /// An unknown field name becomes a new column of the whole table, where the real structure
        /// throws for a field its metadata lacks.
        /// </summary>
        public void SetValue(string name, object value) => values[table.IndexOf(name, true)] = Convert.ToString(value);

        internal RfcStructure CopyTo(RfcTable other)
        {
            var copy = new RfcStructure(other);
            foreach (var v in values) copy.values[v.Key] = v.Value;
            return copy;
        }
    }
}
