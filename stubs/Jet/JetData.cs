// Stand-in for the Access database engine (Jet/ACE OLE DB provider), which does not exist on Linux/Mono:
// an .mdb/.accdb path is a SQLite file, opened through Mono.Data.Sqlite. The classes derive from
// System.Data.Common so that DataAdapter.Fill and Dapper work over them; the shadow files OleDb.cs / OleDb.vb
// give them the System.Data.OleDb names in each consuming project.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;
using System.IO;
using System.Linq;
using Mono.Data.Sqlite;

namespace Jet
{
    public static class JetSchema
    {
        public static readonly Guid Tables = new Guid("c8b52229-5cf3-11ce-ade5-00aa0044773d");
        public static readonly Guid Columns = new Guid("c8b52214-5cf3-11ce-ade5-00aa0044773d");
    }

    public class JetConnection : DbConnection
    {
        private string _connectionString = "";
        private SqliteConnection _sqlite;

        static JetConnection()
        {
            JetFunctions.Register();
        }

        public JetConnection() { }

        public JetConnection(string connectionString)
        {
            _connectionString = connectionString ?? "";
        }

        internal SqliteConnection Sqlite { get { return _sqlite; } }

        public override string ConnectionString
        {
            get { return _connectionString; }
            set { _connectionString = value ?? ""; }
        }

        public override string Database { get { return ""; } }

        /// <summary>The file named by "Data Source=" in the connection string.</summary>
        public override string DataSource
        {
            get
            {
                foreach (string part in _connectionString.Split(';'))
                {
                    int eq = part.IndexOf('=');
                    if (eq > 0 && part.Substring(0, eq).Trim().Equals("Data Source", StringComparison.OrdinalIgnoreCase))
                        return part.Substring(eq + 1).Trim().Trim('\'', '"');
                }
                return "";
            }
        }

        /// <summary>
        /// A fixed version string that is returned even while the connection is closed;
        /// OleDbConnection asks the provider and throws InvalidOperationException when closed.
        /// </summary>
        public override string ServerVersion { get { return "04.00.0000"; } }

        public override ConnectionState State
        {
            get { return _sqlite == null ? ConnectionState.Closed : _sqlite.State; }
        }

        public override void Open()
        {
            // Only Data Source is read from the connection string here; OleDbConnection also needs
            // a Provider keyword and fails to open without one.
            string file = LocalPath(DataSource);
            if (!File.Exists(file))
                throw new JetException("Could not find file '" + DataSource + "'.");
            // Calling Open on an already open connection replaces the inner SQLite connection
            // here, whereas OleDbConnection throws InvalidOperationException.
            _sqlite = new SqliteConnection("Data Source=" + file + ";Version=3;Default Timeout=30");
            _sqlite.Open();
        }

        public override void Close()
        {
            if (_sqlite != null)
            {
                _sqlite.Dispose();
                _sqlite = null;
            }
        }

        public override void ChangeDatabase(string databaseName)
        {
            throw new NotSupportedException();
        }

        protected override DbTransaction BeginDbTransaction(IsolationLevel isolationLevel)
        {
            // Transactions always throw here, although OleDbConnection.BeginTransaction works
            // against Access databases.
            throw new NotSupportedException("Transactions are not used with Access databases here.");
        }

        protected override DbCommand CreateDbCommand()
        {
            return new JetCommand(null, this);
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing) Close();
            base.Dispose(disposing);
        }

        /// <summary>Tables (TABLE_NAME, TABLE_TYPE) or Columns (TABLE_NAME, COLUMN_NAME, ORDINAL_POSITION, DATA_TYPE, …) of the database.</summary>
        public DataTable GetOleDbSchemaTable(Guid schema, object[] restrictions)
        {
            Func<int, string> restriction = i => restrictions != null && restrictions.Length > i ? restrictions[i] as string : null;
            var tables = new List<string>();
            using (var cmd = new SqliteCommand("SELECT name FROM sqlite_master WHERE type='table' AND name NOT LIKE 'sqlite_%' ORDER BY name", _sqlite))
            using (var reader = cmd.ExecuteReader())
                while (reader.Read()) tables.Add(reader.GetString(0));

            // Only the Tables and Columns schemas are built, with a subset of their columns; Jet's
            // own rowsets add fields such as DESCRIPTION and DATE_MODIFIED and also list views and
            // system tables.
            var result = new DataTable(schema == JetSchema.Columns ? "Columns" : "Tables");
            foreach (string column in new[] { "TABLE_CATALOG", "TABLE_SCHEMA", "TABLE_NAME" })
                result.Columns.Add(column, typeof(string));
            if (schema == JetSchema.Tables)
            {
                result.Columns.Add("TABLE_TYPE", typeof(string));
                foreach (string table in tables.Where(t => restriction(2) == null || t.Equals(restriction(2), StringComparison.OrdinalIgnoreCase)))
                    if (restriction(3) == null || restriction(3) == "TABLE")
                        result.Rows.Add(null, null, table, "TABLE");
                return result;
            }
            if (schema != JetSchema.Columns)
                throw new NotSupportedException("Schema " + schema + " is not supported.");
            result.Columns.Add("COLUMN_NAME", typeof(string));
            result.Columns.Add("ORDINAL_POSITION", typeof(long));
            result.Columns.Add("COLUMN_DEFAULT", typeof(string));
            result.Columns.Add("IS_NULLABLE", typeof(bool));
            result.Columns.Add("DATA_TYPE", typeof(int));
            foreach (string table in tables.Where(t => restriction(2) == null || t.Equals(restriction(2), StringComparison.OrdinalIgnoreCase)))
            {
                using (var cmd = new SqliteCommand("PRAGMA table_info([" + table + "])", _sqlite))
                using (var reader = cmd.ExecuteReader())
                    while (reader.Read())
                    {
                        string name = reader.GetString(1);
                        if (restriction(3) != null && !name.Equals(restriction(3), StringComparison.OrdinalIgnoreCase)) continue;
                        result.Rows.Add(null, null, table, name, reader.GetInt64(0) + 1,
                            reader.IsDBNull(4) ? null : reader.GetValue(4).ToString(), reader.GetInt64(3) == 0, OleDbTypeCode(reader.GetString(2)));
                    }
            }
            return result;
        }

        /// <summary>The OLE DB type code Jet reports for a column's declared type.</summary>
        private static int OleDbTypeCode(string declared)
        {
            string type = declared.ToUpperInvariant();
            if (type.StartsWith("BIT") || type.StartsWith("BOOL") || type.StartsWith("YESNO")) return 11;
            // Any declared type containing INT maps to 3 and CURRENCY maps to 5 here, whereas Jet
            // reports 2 for short integers and 6 for currency columns.
            if (type.StartsWith("COUNTER") || type.Contains("INT") || type.StartsWith("LONG")) return 3;
            if (type.StartsWith("DATE") || type.StartsWith("TIME")) return 7;
            if (type.StartsWith("DOUBLE") || type.StartsWith("FLOAT") || type.StartsWith("REAL") || type.StartsWith("NUMERIC") || type.StartsWith("DECIMAL") || type.StartsWith("CURRENCY")) return 5;
            return 130;
        }

        /// <summary>
        /// The path as this machine has it: "\" separators become "/", and a name that differs only in case
        /// from the one on disk is matched (Windows paths are not case-sensitive).
        /// </summary>
        public static string LocalPath(string path)
        {
            string unix = path.Replace('\\', '/');
            while (unix.Contains("//")) unix = unix.Replace("//", "/");
            if (File.Exists(unix) || Directory.Exists(unix)) return unix;
            string[] parts = unix.Split('/');
            string current = unix.StartsWith("/") ? "/" : Directory.GetCurrentDirectory();
            foreach (string part in parts.Where(p => p != ""))
            {
                string next = Path.Combine(current, part);
                if (!File.Exists(next) && !Directory.Exists(next) && Directory.Exists(current))
                {
                    string match = Directory.EnumerateFileSystemEntries(current)
                        .FirstOrDefault(e => Path.GetFileName(e).Equals(part, StringComparison.OrdinalIgnoreCase));
                    if (match != null) next = match;
                }
                current = next;
            }
            return current;
        }
    }

    public class JetException : DbException
    {
        public JetException(string message) : base(message) { }
        public JetException(string message, Exception inner) : base(message, inner) { }
    }

    public class JetParameter : DbParameter
    {
        private object _value;

        public JetParameter() { }

        public JetParameter(string name, object value)
        {
            ParameterName = name;
            _value = value;
        }

        /// <summary>
        /// DbType is a plain stored property that starts at AnsiString and never follows Value, and
        /// ResetDbType sets String; OleDbParameter infers the type from the assigned value.
        /// </summary>
        public override DbType DbType { get; set; }
        public override ParameterDirection Direction { get; set; } = ParameterDirection.Input;
        public override bool IsNullable { get; set; }
        public override string ParameterName { get; set; }
        public override string SourceColumn { get; set; }
        public override DataRowVersion SourceVersion { get; set; }
        public override bool SourceColumnNullMapping { get; set; }
        public override int Size { get; set; }
        public override object Value { get { return _value; } set { _value = value; } }
        public override void ResetDbType() { DbType = DbType.String; }
    }

    public class JetParameterCollection : DbParameterCollection
    {
        private readonly List<DbParameter> _items = new List<DbParameter>();

        public override int Count { get { return _items.Count; } }
        public override object SyncRoot { get { return ((ICollection)_items).SyncRoot; } }
        public override int Add(object value) { _items.Add((DbParameter)value); return _items.Count - 1; }
        public override void AddRange(Array values) { foreach (object v in values) Add(v); }
        public override void Clear() { _items.Clear(); }
        public override bool Contains(object value) { return _items.Contains((DbParameter)value); }
        public override bool Contains(string value) { return IndexOf(value) >= 0; }
        public override void CopyTo(Array array, int index) { ((ICollection)_items).CopyTo(array, index); }
        public override IEnumerator GetEnumerator() { return _items.GetEnumerator(); }
        public override int IndexOf(object value) { return _items.IndexOf((DbParameter)value); }
        /// <summary>
        /// Name lookup is exact and case-sensitive here, and a missing name makes the by-name
        /// members throw ArgumentOutOfRangeException from the list; OleDbParameterCollection
        /// matches names case-insensitively.
        /// </summary>
        public override int IndexOf(string parameterName) { return _items.FindIndex(p => p.ParameterName == parameterName); }
        public override void Insert(int index, object value) { _items.Insert(index, (DbParameter)value); }
        public override void Remove(object value) { _items.Remove((DbParameter)value); }
        public override void RemoveAt(int index) { _items.RemoveAt(index); }
        public override void RemoveAt(string parameterName) { _items.RemoveAt(IndexOf(parameterName)); }
        protected override DbParameter GetParameter(int index) { return _items[index]; }
        protected override DbParameter GetParameter(string parameterName) { return _items[IndexOf(parameterName)]; }
        protected override void SetParameter(int index, DbParameter value) { _items[index] = value; }
        protected override void SetParameter(string parameterName, DbParameter value) { _items[IndexOf(parameterName)] = value; }
    }

    public class JetParameterCollection<TParameter> : JetParameterCollection where TParameter : JetParameter, new()
    {
        public TParameter AddWithValue(string parameterName, object value)
        {
            var parameter = new TParameter { ParameterName = parameterName, Value = value };
            Add(parameter);
            return parameter;
        }
    }

    public class JetCommand : DbCommand
    {
        private JetParameterCollection _parameters;

        public JetCommand() { }

        public JetCommand(string commandText, JetConnection connection)
        {
            CommandText = commandText;
            DbConnection = connection;
        }

        public override string CommandText { get; set; }
        public override int CommandTimeout { get; set; } = 30;
        public override CommandType CommandType { get; set; } = CommandType.Text;
        public override bool DesignTimeVisible { get; set; }
        public override UpdateRowSource UpdatedRowSource { get; set; }
        protected override DbConnection DbConnection { get; set; }
        protected override DbTransaction DbTransaction { get; set; }

        protected override DbParameterCollection DbParameterCollection
        {
            get { return _parameters ?? (_parameters = NewParameters()); }
        }

        protected virtual JetParameterCollection NewParameters()
        {
            return new JetParameterCollection();
        }

        protected override DbParameter CreateDbParameter()
        {
            return new JetParameter();
        }

        /// <summary>
        /// Both are empty here, while OleDbCommand passes them on to the provider.
        /// </summary>
        public override void Cancel() { }
        public override void Prepare() { }

        public override int ExecuteNonQuery()
        {
            // CommandTimeout and CommandType are not passed on: every command runs as text with
            // the SQLite connection's own timeout, whereas OleDbCommand honours both.
            using (SqliteCommand cmd = Translate()) return Run(() => cmd.ExecuteNonQuery());
        }

        public override object ExecuteScalar()
        {
            using (SqliteCommand cmd = Translate()) return Run(() => cmd.ExecuteScalar());
        }

        protected override DbDataReader ExecuteDbDataReader(CommandBehavior behavior)
        {
            SqliteCommand cmd = Translate();
            return Run(() => cmd.ExecuteReader(behavior));
        }

        private static T Run<T>(Func<T> action)
        {
            try
            {
                return action();
            }
            catch (SqliteException ex)
            {
                throw new JetException(ex.Message, ex);
            }
        }

        /// <summary>The SQLite command for the Jet SQL, its parameters bound by position as Jet binds them.</summary>
        private SqliteCommand Translate()
        {
            var connection = DbConnection as JetConnection;
            if (connection == null || connection.State != ConnectionState.Open)
                throw new InvalidOperationException("ExecuteNonQuery requires an open and available Connection.");
            int count;
            var cmd = new SqliteCommand(JetSql.Translate(CommandText, out count), connection.Sqlite);
            if (count > Parameters.Count)
                throw new JetException("No value given for one or more required parameters.");
            for (int i = 0; i < count; i++)
                cmd.Parameters.Add(new SqliteParameter("@p" + i, JetFunctions.ToSqlite(Parameters[i].Value)));
            return cmd;
        }
    }

    public class JetCommand<TConnection, TParameters> : JetCommand
        where TConnection : JetConnection where TParameters : JetParameterCollection, new()
    {
        public JetCommand() { }

        public JetCommand(string commandText)
        {
            CommandText = commandText;
        }

        public JetCommand(string commandText, TConnection connection) : base(commandText, connection) { }

        public new TConnection Connection
        {
            get { return (TConnection)DbConnection; }
            set { DbConnection = value; }
        }

        public new TParameters Parameters
        {
            get { return (TParameters)DbParameterCollection; }
        }

        protected override JetParameterCollection NewParameters()
        {
            return new TParameters();
        }
    }

    public class JetDataAdapter : DbDataAdapter
    {
        public JetDataAdapter() { }

        public JetDataAdapter(JetCommand selectCommand)
        {
            SelectCommand = selectCommand;
        }
    }
}
