using System;
using System.Collections;
using System.Data;
using System.Data.Common;
using System.Data.Jet;
using System.Data.Odbc;
using System.Data.OleDb;
using System.Data.SqlClient;

namespace ALDATA
{
    /// <summary>
    /// Runs SQL on the database that a connection string names: Jet/Access strings (the
    /// repository metabase) go to the Jet engine, other "Provider=" strings to OLE DB,
    /// "Driver="/"DSN=" strings to ODBC and the rest to SQL Server.
    /// </summary>
    public class CData
    {
        /// <summary>How a mapped field's value is written to the database.</summary>
        public enum SQLFormatEnum { text, number }

        private readonly string _connectionString;
        private DbConnection _connection;

        public CData(string connStr)
        {
            _connectionString = connStr;
        }

        /// <summary>The connection, made on first use and not opened here.</summary>
        public DbConnection Connection
        {
            get
            {
                if (_connection == null) _connection = CreateConnection(_connectionString);
                return _connection;
            }
        }

        internal static DbConnection CreateConnection(string connStr)
        {
            string s = (connStr ?? "").ToUpperInvariant();
            if (JetConnection.IsJet(connStr)) return new JetConnection(connStr);
            if (s.Contains("PROVIDER=")) return new OleDbConnection(connStr);
            if (s.Contains("DRIVER=") || s.Contains("DSN=")) return new OdbcConnection(connStr);
            return new SqlConnection(connStr);
        }

        /// <summary>Opens the connection when closed; true when this call opened it.</summary>
        private bool Open()
        {
            if (Connection.State == ConnectionState.Open) return false;
            Connection.Open();
            return true;
        }

        internal DbCommand NewCommand(string sql)
        {
            DbCommand cmd = Connection.CreateCommand();
            cmd.CommandText = sql;
            return cmd;
        }

        /// <summary>Every row of the result as an object[] of its column values.</summary>
        public ArrayList GetDataArrayList(string sql)
        {
            return GetDataArrayList(NewCommand(sql));
        }

        internal ArrayList GetDataArrayList(DbCommand cmd)
        {
            var rows = new ArrayList();
            bool opened = Open();
            try
            {
                using (cmd)
                using (DbDataReader r = cmd.ExecuteReader())
                {
                    while (r.Read())
                    {
                        var row = new object[r.FieldCount];
                        r.GetValues(row);
                        rows.Add(row);
                    }
                }
            }
            finally
            {
                if (opened) Connection.Close();
            }
            return rows;
        }

        public object ExecuteScalar(string sql)
        {
            return ExecuteScalar(NewCommand(sql));
        }

        internal object ExecuteScalar(DbCommand cmd)
        {
            bool opened = Open();
            try
            {
                using (cmd) return cmd.ExecuteScalar();
            }
            finally
            {
                if (opened) Connection.Close();
            }
        }

        /// <summary>An open reader; where this call opened the connection, closing the reader closes it.</summary>
        public IDataReader GetDataReader(string sql)
        {
            bool opened = Open();
            return NewCommand(sql).ExecuteReader(opened ? CommandBehavior.CloseConnection : CommandBehavior.Default);
        }

        /// <summary>Runs the SQL inside a transaction: committed when it succeeds, rolled back when it fails.</summary>
        public void ExecTransaction(string sql)
        {
            bool opened = Open();
            try
            {
                using (DbTransaction tx = Connection.BeginTransaction())
                using (DbCommand cmd = NewCommand(sql))
                {
                    cmd.Transaction = tx;
                    try
                    {
                        cmd.ExecuteNonQuery();
                        tx.Commit();
                    }
                    catch
                    {
                        tx.Rollback();
                        throw;
                    }
                }
            }
            finally
            {
                if (opened) Connection.Close();
            }
        }

        /// <summary>The database's tables as its provider lists them (TABLE_NAME, TABLE_TYPE).</summary>
        protected DataTable GetTables()
        {
            bool opened = Open();
            try
            {
                return Connection.GetSchema("Tables");
            }
            finally
            {
                if (opened) Connection.Close();
            }
        }

        public bool TableExists(string tableName)
        {
            foreach (DataRow row in GetTables().Rows)
                if (string.Equals(Convert.ToString(row["TABLE_NAME"]), tableName, StringComparison.OrdinalIgnoreCase)) return true;
            return false;
        }

        public void DisConnect()
        {
            if (_connection == null) return;
            _connection.Close();
            _connection.Dispose();
            _connection = null;
        }
    }
}
