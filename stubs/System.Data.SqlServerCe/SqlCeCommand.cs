// Part of the SQL Server Compact stand-in: runs the SQL on SQLite. Positional "?" parameters
// become @p1, @p2, ...; "SELECT [DISTINCT] TOP n" becomes a LIMIT; INFORMATION_SCHEMA.TABLES
// is read from SQLite's own table list.
using System.Data.Common;
using System.Text;
using System.Text.RegularExpressions;
using Microsoft.Data.Sqlite;

namespace System.Data.SqlServerCe
{
    public class SqlCeCommand : DbCommand
    {
        private readonly SqliteCommand _inner = new SqliteCommand();
        private SqlCeConnection _connection;

        public override string CommandText { get; set; }
        public override int CommandTimeout { get { return _inner.CommandTimeout; } set { _inner.CommandTimeout = value; } }
        public override CommandType CommandType { get { return _inner.CommandType; } set { _inner.CommandType = value; } }
        public override bool DesignTimeVisible { get; set; }
        public override UpdateRowSource UpdatedRowSource { get { return _inner.UpdatedRowSource; } set { _inner.UpdatedRowSource = value; } }

        protected override DbConnection DbConnection
        {
            get { return _connection; }
            set { _connection = (SqlCeConnection)value; _inner.Connection = _connection == null ? null : _connection.Inner; }
        }

        protected override DbParameterCollection DbParameterCollection { get { return _inner.Parameters; } }

        protected override DbTransaction DbTransaction
        {
            get { return _inner.Transaction; }
            set { _inner.Transaction = (SqliteTransaction)value; }
        }

        public override void Cancel() { _inner.Cancel(); }
        /// <summary>
        /// This is an empty body, so nothing is prepared, unlike SqlCeCommand.Prepare in SQL Server
        /// Compact.
        /// </summary>
        public override void Prepare() { }
        protected override DbParameter CreateDbParameter() { return _inner.CreateParameter(); }

        private static readonly Regex Top = new Regex(@"^\s*SELECT\s+(DISTINCT\s+)?TOP\s*\(?\s*(\d+)\s*\)?", RegexOptions.IgnoreCase);
        private static readonly Regex InfoTables = new Regex(@"information_schema\.tables", RegexOptions.IgnoreCase);

        private void PrepareInner()
        {
            string sql = CommandText ?? "";
            // The substituted query has only table_name and table_type columns, fewer than SQL
            // Server Compact's INFORMATION_SCHEMA.TABLES has, so a query naming any other column
            // of that view fails here.
            sql = InfoTables.Replace(sql, "(SELECT name AS table_name, CASE type WHEN 'view' THEN 'VIEW' ELSE 'TABLE' END AS table_type FROM sqlite_master WHERE type IN ('table','view') AND name NOT LIKE 'sqlite_%')");
            Match m = Top.Match(sql);
            if (m.Success)
                sql = "SELECT " + m.Groups[1].Value + sql.Substring(m.Length) + " LIMIT " + m.Groups[2].Value;
            var sb = new StringBuilder();
            int n = 0;
            char quote = '\0';
            foreach (char c in sql)
            {
                if (quote != '\0') { if (c == quote) quote = '\0'; }
                else if (c == '\'' || c == '"') quote = c;
                else if (c == '[') quote = ']';
                else if (c == '?')
                {
                    n++;
                    string name = "@p" + n;
                    if (n <= _inner.Parameters.Count && string.IsNullOrEmpty(_inner.Parameters[n - 1].ParameterName))
                        _inner.Parameters[n - 1].ParameterName = name;
                    sb.Append(n <= _inner.Parameters.Count ? _inner.Parameters[n - 1].ParameterName : name);
                    continue;
                }
                sb.Append(c);
            }
            _inner.CommandText = sb.ToString();
        }

        public override int ExecuteNonQuery() { PrepareInner(); return _inner.ExecuteNonQuery(); }

        public override object ExecuteScalar()
        {
            using (DbDataReader r = ExecuteDbDataReader(CommandBehavior.Default))
                return r.Read() ? r.GetValue(0) : null;
        }

        protected override DbDataReader ExecuteDbDataReader(CommandBehavior behavior)
        {
            PrepareInner();
            return new SqlCeDataReader(_inner.ExecuteReader(behavior));
        }
    }
}
