// Stand-in for SQL Server (the central exam database, reached through System.Data.SqlClient), which cannot be had
// here: the database a connection string names (Initial Catalog, a file; ".mdf" when it has no extension) is a
// SQLite file, opened through Mono.Data.Sqlite; the server it names is this machine. The classes carry the
// SqlClient names and members the project calls; the shadow file SqlClient.cs puts them under those names in
// each consuming project. Stored procedures are the database's own, in its table StoredProcedures (see
// TQCexamonline.sql), run with the command's parameters.
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;
using System.IO;
using System.Linq;
using System.Text.RegularExpressions;
using Jet;
using Mono.Data.Sqlite;

namespace SqlServer
{
    public class SqlServerException : DbException
    {
        public SqlServerException(string message) : base(message) { }
        public SqlServerException(string message, Exception inner) : base(message, inner) { }
    }

    public class SqlConnection : DbConnection
    {
        private string _connectionString = "";
        private SqliteConnection _sqlite;

        static SqlConnection()
        {
            TSql.Register();
        }

        public SqlConnection() { }

        public SqlConnection(string connectionString)
        {
            _connectionString = connectionString ?? "";
        }

        internal SqliteConnection Sqlite { get { return _sqlite; } }

        public override string ConnectionString
        {
            get { return _connectionString; }
            set { _connectionString = value ?? ""; }
        }

        /// <summary>The database: Initial Catalog (or Database, AttachDbFilename).</summary>
        public override string Database { get { return Setting("Initial Catalog", "Database", "AttachDbFilename"); } }

        /// <summary>The server: Data Source (or Server).</summary>
        public override string DataSource { get { return Setting("Data Source", "Server"); } }

        /// <summary>
        /// A fixed string in this stub; SqlClient's SqlConnection reports the version of the server
        /// it is connected to.
        /// </summary>
        public override string ServerVersion { get { return "10.50.1600"; } }

        public override ConnectionState State
        {
            get { return _sqlite == null ? ConnectionState.Closed : _sqlite.State; }
        }

        private string Setting(params string[] keys)
        {
            var builder = new DbConnectionStringBuilder { ConnectionString = _connectionString };
            object value;
            foreach (string key in keys)
                if (builder.TryGetValue(key, out value)) return value.ToString().Trim();
            return "";
        }

        public override void Open()
        {
            string file = Database;
            if (file != "" && Path.GetExtension(file) == "") file += ".mdf";
            file = JetConnection.LocalPath(file);
            if (Database == "" || !File.Exists(file))
                throw new SqlServerException("Cannot open database \"" + Database + "\" requested by the login. The login failed.");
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

        /// <summary>
        /// This stub always throws; SqlClient's SqlConnection switches the open connection to the
        /// named database.
        /// </summary>
        public override void ChangeDatabase(string databaseName)
        {
            throw new NotSupportedException();
        }

        public new SqlTransaction BeginTransaction()
        {
            return new SqlTransaction(this, _sqlite.BeginTransaction());
        }

        /// <summary>
        /// The requested isolation level is ignored here, while SqlClient's SqlConnection begins
        /// the transaction at that level.
        /// </summary>
        protected override DbTransaction BeginDbTransaction(IsolationLevel isolationLevel)
        {
            return BeginTransaction();
        }

        protected override DbCommand CreateDbCommand()
        {
            return new SqlCommand(null, this);
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing) Close();
            base.Dispose(disposing);
        }
    }

    public class SqlTransaction : DbTransaction
    {
        private readonly SqlConnection _connection;
        private readonly SqliteTransaction _sqlite;

        internal SqlTransaction(SqlConnection connection, SqliteTransaction sqlite)
        {
            _connection = connection;
            _sqlite = sqlite;
        }

        public new SqlConnection Connection { get { return _connection; } }
        protected override DbConnection DbConnection { get { return _connection; } }
        /// <summary>
        /// This stub always reports ReadCommitted, while SqlClient's transaction reports the level
        /// it was begun with.
        /// </summary>
        public override IsolationLevel IsolationLevel { get { return IsolationLevel.ReadCommitted; } }
        public override void Commit() { _sqlite.Commit(); }
        public override void Rollback() { _sqlite.Rollback(); }
    }

    public class SqlParameter : JetParameter
    {
        public SqlParameter() { }
        public SqlParameter(string name, object value) : base(name, value) { }

        public SqlParameter(string name, SqlDbType type, int size = 0)
        {
            ParameterName = name;
            SqlDbType = type;
            Size = size;
        }

        public SqlDbType SqlDbType { get; set; } = SqlDbType.NVarChar;

        /// <summary>The name as the statement writes it, with its @.</summary>
        internal string Marker { get { return ParameterName.StartsWith("@") ? ParameterName : "@" + ParameterName; } }
    }

    public class SqlParameterCollection : JetParameterCollection<SqlParameter>
    {
        public SqlParameter Add(string parameterName, SqlDbType sqlDbType)
        {
            return Add(parameterName, sqlDbType, 0);
        }

        public SqlParameter Add(string parameterName, SqlDbType sqlDbType, int size)
        {
            var parameter = new SqlParameter(parameterName, sqlDbType, size);
            Add(parameter);
            return parameter;
        }

        public new SqlParameter this[string parameterName]
        {
            get { return (SqlParameter)GetParameter(parameterName); }
        }

        public new SqlParameter this[int index]
        {
            get { return (SqlParameter)GetParameter(index); }
        }
    }

    public class SqlCommand : DbCommand
    {
        private readonly SqlParameterCollection _parameters = new SqlParameterCollection();

        public SqlCommand() { }

        public SqlCommand(string cmdText)
        {
            CommandText = cmdText;
        }

        public SqlCommand(string cmdText, SqlConnection connection)
        {
            CommandText = cmdText;
            Connection = connection;
        }

        public override string CommandText { get; set; }
        /// <summary>
        /// The timeout is kept but never applied to the SQLite command, while SqlClient's
        /// SqlCommand stops a command that runs past it.
        /// </summary>
        public override int CommandTimeout { get; set; } = 30;
        public override CommandType CommandType { get; set; } = CommandType.Text;
        public override bool DesignTimeVisible { get; set; }
        public override UpdateRowSource UpdatedRowSource { get; set; }
        public new SqlConnection Connection { get; set; }
        public new SqlTransaction Transaction { get; set; }
        public new SqlParameterCollection Parameters { get { return _parameters; } }

        protected override DbConnection DbConnection
        {
            get { return Connection; }
            set { Connection = (SqlConnection)value; }
        }

        protected override DbTransaction DbTransaction
        {
            get { return Transaction; }
            set { Transaction = (SqlTransaction)value; }
        }

        protected override DbParameterCollection DbParameterCollection { get { return _parameters; } }

        protected override DbParameter CreateDbParameter()
        {
            return new SqlParameter();
        }

        /// <summary>
        /// Both are empty here: SqlClient's Cancel tries to stop a running command, and its Prepare
        /// makes a prepared statement on the server.
        /// </summary>
        public override void Cancel() { }
        public override void Prepare() { }

        /// <summary>The rows affected; SELECT … INTO counts the rows of the table it made, as SQL Server does.</summary>
        public override int ExecuteNonQuery()
        {
            if (CommandType == CommandType.StoredProcedure) return RunProcedure();
            using (SqliteCommand cmd = Translate())
            {
                int rows = Run(() => cmd.ExecuteNonQuery());
                Match into = Regex.Match(cmd.CommandText, @"^CREATE (?:TEMP )?TABLE (\S+) AS SELECT ");
                if (!into.Success) return rows;
                using (var count = new SqliteCommand("SELECT count(*) FROM " + into.Groups[1].Value, cmd.Connection))
                    return Convert.ToInt32(Run(() => count.ExecuteScalar()));
            }
        }

        /// <summary>
        /// Unlike ExecuteNonQuery and ExecuteReader, this stub does not look at CommandType, so a
        /// stored-procedure name is translated and run as plain text, while SqlClient's SqlCommand
        /// calls the procedure.
        /// </summary>
        public override object ExecuteScalar()
        {
            using (SqliteCommand cmd = Translate()) return Run(() => cmd.ExecuteScalar());
        }

        protected override DbDataReader ExecuteDbDataReader(CommandBehavior behavior)
        {
            SqliteCommand cmd = CommandType == CommandType.StoredProcedure ? Procedure() : Translate();
            return Run(() => cmd.ExecuteReader(behavior));
        }

        internal static T Run<T>(Func<T> action)
        {
            try
            {
                return action();
            }
            catch (SqliteException ex)
            {
                throw new SqlServerException(ex.Message, ex);
            }
        }

        private SqliteConnection Open()
        {
            if (Connection == null || Connection.State != ConnectionState.Open)
                throw new InvalidOperationException("ExecuteNonQuery requires an open and available Connection.");
            return Connection.Sqlite;
        }

        /// <summary>The SQLite command for the T-SQL text, its parameters bound by name.</summary>
        private SqliteCommand Translate()
        {
            return Bind(new SqliteCommand(TSql.Translate(CommandText), Open()));
        }

        /// <summary>The parameters bound by name; a date-typed one as the database keeps dates.</summary>
        private SqliteCommand Bind(SqliteCommand cmd)
        {
            var dates = new[] { SqlDbType.DateTime, SqlDbType.SmallDateTime, SqlDbType.Date, SqlDbType.DateTime2 };
            foreach (SqlParameter parameter in Parameters.Cast<SqlParameter>().Where(p => p.SqlDbType != SqlDbType.Structured))
                cmd.Parameters.Add(new SqliteParameter(parameter.Marker, dates.Contains(parameter.SqlDbType) && !(parameter.Value is DBNull) && parameter.Value != null
                    ? TSql.ToDate(parameter.Value) : JetFunctions.ToSqlite(parameter.Value)));
            return cmd;
        }

        /// <summary>
        /// The stored procedure's SQLite command: its definition from the database's StoredProcedures, its parameters bound,
        /// the rows of a table-valued one in the temporary table of its name ([@dt]). A procedure the database does not hold
        /// fails as on SQL Server.
        /// </summary>
        private SqliteCommand Procedure()
        {
            SqliteConnection sqlite = Open();
            string name = Regex.Replace(CommandText.Trim(), @"^\[?dbo\]?\.", "", RegexOptions.IgnoreCase).Trim('[', ']');
            object definition = null;
            using (var find = new SqliteCommand("SELECT Definition FROM StoredProcedures WHERE Name = @name", sqlite))
            {
                find.Parameters.Add(new SqliteParameter("@name", name));
                try { definition = find.ExecuteScalar(); } catch (SqliteException) { }
            }
            if (definition == null || definition is DBNull)
                throw new SqlServerException("Could not find stored procedure '" + name + "'.");
            foreach (SqlParameter table in Parameters.Cast<SqlParameter>().Where(p => p.SqlDbType == SqlDbType.Structured))
            {
                var rows = (DataTable)table.Value;
                var columns = rows.Columns.Cast<DataColumn>().Select(c => c.ColumnName).ToList();
                using (var create = new SqliteCommand("DROP TABLE IF EXISTS temp.[" + table.Marker + "]; CREATE TEMP TABLE [" + table.Marker + "] ([" + string.Join("], [", columns) + "])", sqlite))
                    Run(() => create.ExecuteNonQuery());
                SqlBulkCopy.WriteRows(sqlite, table.Marker, rows, columns, true);
            }
            return Bind(new SqliteCommand((string)definition, sqlite));
        }

        /// <summary>
        /// Runs a stored procedure; its output parameters take the values of the columns of their names (@Rows) in the
        /// first row of the last row set it gives. The rows its statements affected are counted.
        /// </summary>
        private int RunProcedure()
        {
            var outputs = Parameters.Cast<SqlParameter>().Where(p => p.Direction != ParameterDirection.Input).ToList();
            using (SqliteCommand cmd = Procedure())
            using (SqliteDataReader reader = Run(() => cmd.ExecuteReader()))
            {
                do
                    if (Run(() => reader.Read()))
                        for (int i = 0; i < reader.FieldCount; i++)
                            foreach (SqlParameter output in outputs.Where(p => p.Marker == reader.GetName(i)))
                                output.Value = reader.GetValue(i);
                while (Run(() => reader.NextResult()));
                reader.Close();
                return reader.RecordsAffected;
            }
        }
    }

    public class SqlDataAdapter : DbDataAdapter
    {
        public SqlDataAdapter() { }

        public SqlDataAdapter(SqlCommand selectCommand)
        {
            SelectCommand = selectCommand;
        }
    }

    /// <summary>Column mappings by name, source column to destination column.</summary>
    public class SqlBulkCopyColumnMappingCollection : List<KeyValuePair<string, string>>
    {
        public void Add(string sourceColumn, string destinationColumn)
        {
            Add(new KeyValuePair<string, string>(sourceColumn, destinationColumn));
        }
    }

    public class SqlBulkCopy : IDisposable
    {
        private readonly SqlConnection _connection;
        private readonly System.Data.SqlClient.SqlBulkCopyOptions _options;

        public SqlBulkCopy(SqlConnection connection) : this(connection, System.Data.SqlClient.SqlBulkCopyOptions.Default, null) { }

        /// <summary>The rows go into the transaction the connection has begun, if any (SQLite has one per connection).</summary>
        public SqlBulkCopy(SqlConnection connection, System.Data.SqlClient.SqlBulkCopyOptions copyOptions, SqlTransaction externalTransaction)
        {
            _connection = connection;
            _options = copyOptions;
        }

        public string DestinationTableName { get; set; }
        public SqlBulkCopyColumnMappingCollection ColumnMappings { get; } = new SqlBulkCopyColumnMappingCollection();

        /// <summary>
        /// Writes the table's rows, all or none. Without mappings, source columns go to the destination's columns by
        /// position; a mapping names a source column (found as DataTable finds it) and a destination column, whose
        /// name must match exactly, case included, as SqlBulkCopy's does.
        /// </summary>
        public void WriteToServer(DataTable table)
        {
            var destination = new List<string>();
            using (var info = new SqliteCommand("PRAGMA table_info([" + DestinationTableName.Trim('[', ']') + "])", _connection.Sqlite))
            using (var reader = info.ExecuteReader())
                while (reader.Read()) destination.Add(reader.GetString(1));
            if (destination.Count == 0)
                throw new InvalidOperationException("Cannot access destination table '" + DestinationTableName + "'.");

            var source = new List<string>();
            var target = new List<string>();
            if (ColumnMappings.Count == 0)
                for (int i = 0; i < Math.Min(table.Columns.Count, destination.Count); i++)
                {
                    source.Add(table.Columns[i].ColumnName);
                    target.Add(destination[i]);
                }
            foreach (var mapping in ColumnMappings)
            {
                if (!table.Columns.Contains(mapping.Key) || !destination.Contains(mapping.Value))
                    throw new InvalidOperationException("The given ColumnMapping does not match up with any column in the source or destination.");
                source.Add(table.Columns[mapping.Key].ColumnName);
                target.Add(mapping.Value);
            }
            WriteRows(_connection.Sqlite, DestinationTableName.Trim('[', ']'), table, source, (_options & System.Data.SqlClient.SqlBulkCopyOptions.KeepNulls) != 0, target);
        }

        /// <summary>
        /// Inserts the rows' source columns into the table's target columns (the same names if none), all or none;
        /// a null is left to the column's default unless keepNulls.
        /// </summary>
        internal static int WriteRows(SqliteConnection sqlite, string table, DataTable rows, List<string> source, bool keepNulls, List<string> target = null)
        {
            target = target ?? source;
            Action<string> exec = sql => { using (var cmd = new SqliteCommand(sql, sqlite)) SqlCommand.Run(() => cmd.ExecuteNonQuery()); };
            int count = 0;
            exec("SAVEPOINT bulkcopy");
            try
            {
                foreach (DataRow row in rows.Rows)
                {
                    if (row.RowState == DataRowState.Deleted) continue;
                    var columns = Enumerable.Range(0, source.Count).Where(i => keepNulls || !(row[source[i]] is DBNull)).ToList();
                    string sql = columns.Count == 0 ? "INSERT INTO [" + table + "] DEFAULT VALUES"
                        : "INSERT INTO [" + table + "] (" + string.Join(", ", columns.Select(i => "[" + target[i] + "]")) + ") VALUES (" + string.Join(", ", columns.Select(i => "@p" + i)) + ")";
                    using (var cmd = new SqliteCommand(sql, sqlite))
                    {
                        foreach (int i in columns)
                            cmd.Parameters.Add(new SqliteParameter("@p" + i, JetFunctions.ToSqlite(row[source[i]])));
                        count += SqlCommand.Run(() => cmd.ExecuteNonQuery());
                    }
                }
                exec("RELEASE bulkcopy");
            }
            catch
            {
                exec("ROLLBACK TO bulkcopy");
                exec("RELEASE bulkcopy");
                throw;
            }
            return count;
        }

        /// <summary>
        /// Both are empty here, since the copier holds no resources and leaves the connection to
        /// its owner.
        /// </summary>
        public void Close() { }
        public void Dispose() { }
    }
}
