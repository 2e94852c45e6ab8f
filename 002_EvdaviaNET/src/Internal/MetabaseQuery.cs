/*
 * Runs parameterized SQL against a metabase through a CData object built from the connection
 * string. Command opens the connection, and every method disconnects in a finally block, whether
 * the command succeeds or throws. Rows buffers every result row as an object array before
 * disconnecting, and Execute returns the affected-row count. The Str, Lng, Bool and Date helpers
 * turn the returned cells into plain values.
 */
using System;
using System.Collections.Generic;
using System.Data.Common;
using ALDATA;

namespace Evdavia.NET.InternalObjects
{
    /// <summary>SQL on a metabase with its values given as parameters (? marks, in order).</summary>
    internal static class MetabaseQuery
    {
        public static List<object[]> Rows(string connectionString, string sql, params object[] values)
        {
            CData data = new CData(connectionString);
            List<object[]> rows = new List<object[]>();
            try
            {
                DbCommand cmd = Command(data, sql, values);
                using (DbDataReader r = cmd.ExecuteReader())
                {
                    while (r.Read())
                    {
                        // GetValues fills the array in select-list order, so callers read columns
                        // by their position in their own SELECT.
                        object[] row = new object[r.FieldCount];
                        r.GetValues(row);
                        rows.Add(row);
                    }
                }
            }
            finally
            {
                data.DisConnect();
            }
            return rows;
        }

        public static int Execute(string connectionString, string sql, params object[] values)
        {
            CData data = new CData(connectionString);
            try
            {
                return Command(data, sql, values).ExecuteNonQuery();
            }
            finally
            {
                data.DisConnect();
            }
        }

        private static DbCommand Command(CData data, string sql, object[] values)
        {
            data.Connection.Open();
            DbCommand cmd = data.Connection.CreateCommand();
            cmd.CommandText = sql;
            // Parameters are unnamed, so their order must match the ? marks. A null is sent as
            // DBNull.Value so that it reaches the database as SQL NULL.
            foreach (object v in values)
            {
                DbParameter p = cmd.CreateParameter();
                p.Value = v ?? DBNull.Value;
                cmd.Parameters.Add(p);
            }
            return cmd;
        }

        /// <summary>
        /// Null and DBNull give "", 0, false and DateTime.MinValue, so an empty cell never throws
        /// here. Other values go through Convert and can still throw on text that does not parse.
        /// </summary>
        public static string Str(object v) { return v == null || v is DBNull ? "" : Convert.ToString(v); }
        public static long Lng(object v) { return v == null || v is DBNull ? 0 : Convert.ToInt64(v); }
        public static bool Bool(object v) { return v != null && !(v is DBNull) && Convert.ToBoolean(v); }
        public static DateTime Date(object v) { return v == null || v is DBNull ? DateTime.MinValue : Convert.ToDateTime(v); }
    }
}
