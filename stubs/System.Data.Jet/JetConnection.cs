// Stand-in for the Jet 4.0 OLE DB provider / Access ODBC driver, which do not run here.
// A Jet connection string ("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=x.svd" or
// "Driver={Microsoft Access Driver (*.mdb)};Dbq=x.mdb") opens the named file as a SQLite
// database through Microsoft.Data.Sqlite; the Access SQL sent to it is rewritten by JetSql.
using System.Data.Common;
using System.IO;
using Microsoft.Data.Sqlite;

namespace System.Data.Jet
{
    public class JetConnection : DbConnection
    {
        private readonly SqliteConnection _inner = new SqliteConnection();
        private string _connectionString;

        public JetConnection(string connectionString) { ConnectionString = connectionString; }

        /// <summary>True where the string names the Jet provider or the Access ODBC driver.</summary>
        public static bool IsJet(string connectionString)
        {
            string s = (connectionString ?? "").ToUpperInvariant();
            return s.Contains("MICROSOFT.JET.OLEDB") || s.Contains("MICROSOFT.ACE.OLEDB") || s.Contains("MICROSOFT ACCESS DRIVER");
        }

        public override string ConnectionString
        {
            get { return _connectionString; }
            set
            {
                _connectionString = value;
                var b = new DbConnectionStringBuilder { ConnectionString = value };
                object file;
                if (!b.TryGetValue("Data Source", out file)) b.TryGetValue("Dbq", out file);
                string path = Convert.ToString(file);
                if (Path.DirectorySeparatorChar == '/') path = path.Replace('\\', '/');
                // Jet opens an existing file only; it never creates one.
                _inner.ConnectionString = new SqliteConnectionStringBuilder { DataSource = path, Mode = SqliteOpenMode.ReadWrite, Pooling = false }.ToString();
            }
        }

        public override string Database { get { return ""; } }
        public override string DataSource { get { return _inner.DataSource; } }
        public override string ServerVersion { get { return "04.00.0000"; } }
        public override ConnectionState State { get { return _inner.State; } }
        public override void ChangeDatabase(string databaseName) { throw new NotSupportedException(); }
        public override void Open() { _inner.Open(); }
        public override void Close() { _inner.Close(); }
        /// <summary>
        /// The isolation level argument is ignored here, and SQLite's default transaction is
        /// started instead; OleDbConnection passes the requested level on to the provider.
        /// </summary>
        protected override DbTransaction BeginDbTransaction(IsolationLevel isolationLevel) { return _inner.BeginTransaction(); }
        protected override DbCommand CreateDbCommand() { return new JetCommand(_inner.CreateCommand(), this); }

        /// <summary>"Tables" as OLE DB gives it: TABLE_NAME and TABLE_TYPE (TABLE or VIEW).</summary>
        public override DataTable GetSchema(string collectionName)
        {
            // Only the Tables collection is supported. OleDbConnection also answers other
            // collections such as Columns, Indexes and MetaDataCollections, which throw
            // NotSupportedException here.
            if (!string.Equals(collectionName, "Tables", StringComparison.OrdinalIgnoreCase))
                throw new NotSupportedException(collectionName);
            var dt = new DataTable("Tables");
            dt.Columns.Add("TABLE_NAME");
            dt.Columns.Add("TABLE_TYPE");
            using (var cmd = _inner.CreateCommand())
            {
                cmd.CommandText = "SELECT name, UPPER(type) FROM sqlite_master WHERE type IN ('table','view') AND name NOT LIKE 'sqlite%' ORDER BY name";
                using (var r = cmd.ExecuteReader())
                    while (r.Read()) dt.Rows.Add(r.GetString(0), r.GetString(1));
            }
            return dt;
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing) _inner.Dispose();
            base.Dispose(disposing);
        }
    }

    public class JetCommand : DbCommand
    {
        private readonly SqliteCommand _inner;
        private DbConnection _connection;

        internal JetCommand(SqliteCommand inner, DbConnection connection) { _inner = inner; _connection = connection; }

        public override string CommandText { get; set; }
        public override int CommandTimeout { get { return _inner.CommandTimeout; } set { _inner.CommandTimeout = value; } }
        public override CommandType CommandType { get { return _inner.CommandType; } set { _inner.CommandType = value; } }
        public override bool DesignTimeVisible { get; set; }
        public override UpdateRowSource UpdatedRowSource { get { return _inner.UpdatedRowSource; } set { _inner.UpdatedRowSource = value; } }
        protected override DbConnection DbConnection { get { return _connection; } set { _connection = value; } }
        protected override DbParameterCollection DbParameterCollection { get { return _inner.Parameters; } }
        protected override DbTransaction DbTransaction { get { return _inner.Transaction; } set { _inner.Transaction = (SqliteTransaction)value; } }
        public override void Cancel() { _inner.Cancel(); }
        /// <summary>
        /// This is an empty body, so nothing is prepared, unlike OleDbCommand.Prepare. The SQL is
        /// rewritten only when the command runs.
        /// </summary>
        public override void Prepare() { }
        protected override DbParameter CreateDbParameter() { return _inner.CreateParameter(); }

        private SqliteCommand Ready()
        {
            _inner.CommandText = JetSql.ToSqlite(CommandText);
            for (int i = 0; i < _inner.Parameters.Count; i++)
                if (string.IsNullOrEmpty(_inner.Parameters[i].ParameterName)) _inner.Parameters[i].ParameterName = "@p" + (i + 1);
            return _inner;
        }

        protected override DbDataReader ExecuteDbDataReader(CommandBehavior behavior) { return new JetDataReader(Ready().ExecuteReader(behavior)); }
        public override int ExecuteNonQuery() { return Ready().ExecuteNonQuery(); }

        public override object ExecuteScalar()
        {
            using (DbDataReader r = ExecuteDbDataReader(CommandBehavior.Default))
                return r.Read() && r.FieldCount > 0 ? r.GetValue(0) : null;
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing) _inner.Dispose();
            base.Dispose(disposing);
        }
    }
}
