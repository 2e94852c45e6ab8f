// Stand-in for SQL Server Compact 3.5 (System.Data.SqlServerCe), which does not run here.
// The .sdf file named by "Data Source" is a SQLite database opened through Microsoft.Data.Sqlite;
// the SSCE: settings of the connection string have no meaning for it and are dropped.
using System.Data.Common;
using System.IO;
using Microsoft.Data.Sqlite;

namespace System.Data.SqlServerCe
{
    public class SqlCeConnection : DbConnection
    {
        internal readonly SqliteConnection Inner = new SqliteConnection();
        private string _connectionString;

        public SqlCeConnection() { }

        public SqlCeConnection(string connectionString) { ConnectionString = connectionString; }

        /// <summary>The file that a SQL Compact connection string names, with '/' on this system.</summary>
        internal static string FileOf(string connectionString)
        {
            var b = new DbConnectionStringBuilder { ConnectionString = connectionString };
            object file;
            b.TryGetValue("Data Source", out file);
            string path = Convert.ToString(file);
            if (Path.DirectorySeparatorChar == '/') path = path.Replace('\\', '/');
            return path;
        }

        public override string ConnectionString
        {
            get { return _connectionString; }
            set
            {
                _connectionString = value;
                // SQL Compact opens an existing file only; SqlCeEngine.CreateDatabase makes it.
                Inner.ConnectionString = new SqliteConnectionStringBuilder { DataSource = FileOf(value), Mode = SqliteOpenMode.ReadWrite, Pooling = false }.ToString();
            }
        }

        public override string Database { get { return ""; } }
        public override string DataSource { get { return Inner.DataSource; } }
        public override string ServerVersion { get { return "3.5.8080.0"; } }
        public override ConnectionState State { get { return Inner.State; } }
        public override void ChangeDatabase(string databaseName) { throw new NotSupportedException(); }
        public override void Open() { Inner.Open(); }
        public override void Close() { Inner.Close(); }

        protected override DbTransaction BeginDbTransaction(IsolationLevel isolationLevel)
        {
            return Inner.BeginTransaction(isolationLevel);
        }

        protected override DbCommand CreateDbCommand()
        {
            return new SqlCeCommand { Connection = this };
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing) Inner.Dispose();
            base.Dispose(disposing);
        }
    }

    /// <summary>Makes the database file.</summary>
    public class SqlCeEngine : IDisposable
    {
        private readonly string _connectionString;

        public SqlCeEngine(string connectionString) { _connectionString = connectionString; }

        public void CreateDatabase()
        {
            string path = SqlCeConnection.FileOf(_connectionString);
            if (File.Exists(path)) throw new SqlCeException("The database file already exists. [ File name = " + path + " ]");
            using (var c = new SqliteConnection(new SqliteConnectionStringBuilder { DataSource = path, Mode = SqliteOpenMode.ReadWriteCreate, Pooling = false }.ToString()))
            {
                c.Open();
                using (var cmd = c.CreateCommand())
                {
                    // An empty SQLite file is only written once something is in it.
                    cmd.CommandText = "PRAGMA user_version = 1";
                    cmd.ExecuteNonQuery();
                }
            }
        }

        public void Dispose() { }
    }

    public class SqlCeException : DbException
    {
        public SqlCeException(string message) : base(message) { }
    }

    public class SqlCeDataAdapter : DbDataAdapter
    {
        public SqlCeDataAdapter(SqlCeCommand selectCommand) { SelectCommand = selectCommand; }
    }
}
