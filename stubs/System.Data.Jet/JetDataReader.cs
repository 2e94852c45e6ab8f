// Part of the Jet stand-in: hands rows back with the .NET types that Jet gives for the
// column's Access type (Long -> Int32, Yes/No -> Boolean, Date/Time -> DateTime, ...).
// Jet 4.0 has no 64-bit integers, so an integer result of an expression comes back as Int32.
using System.Collections;
using System.Data.Common;
using System.Globalization;
using Microsoft.Data.Sqlite;

namespace System.Data.Jet
{
    public class JetDataReader : DbDataReader
    {
        private readonly SqliteDataReader _inner;

        internal JetDataReader(SqliteDataReader inner) { _inner = inner; }

        private Type Declared(int i)
        {
            string t = (_inner.GetDataTypeName(i) ?? "").ToUpperInvariant();
            int p = t.IndexOf('(');
            if (p >= 0) t = t.Substring(0, p).Trim();
            switch (t)
            {
                case "INTEGER": case "INT": case "LONG": case "COUNTER": case "AUTOINCREMENT": return typeof(int);
                case "SMALLINT": case "SHORT": return typeof(short);
                case "BYTE": case "TINYINT": return typeof(byte);
                case "BIT": case "YESNO": case "LOGICAL": case "BOOLEAN": return typeof(bool);
                case "DATETIME": case "DATE": case "TIME": return typeof(DateTime);
                case "CURRENCY": case "MONEY": case "DECIMAL": case "NUMERIC": return typeof(decimal);
                case "DOUBLE": case "FLOAT": case "REAL": return typeof(double);
                case "SINGLE": return typeof(float);
                case "TEXT": case "VARCHAR": case "CHAR": case "MEMO": case "LONGTEXT": return typeof(string);
                case "BLOB": case "BINARY": case "VARBINARY": case "LONGBINARY": case "IMAGE": return typeof(byte[]);
                default: return null;
            }
        }

        public override object GetValue(int ordinal)
        {
            object v = _inner.GetValue(ordinal);
            if (v is DBNull) return v;
            Type t = Declared(ordinal);
            if (t == null) return v is long && (long)v >= int.MinValue && (long)v <= int.MaxValue ? (object)(int)(long)v : v;
            if (t == typeof(bool)) return Convert.ToInt64(v, CultureInfo.InvariantCulture) != 0;
            if (t == typeof(DateTime) && v is string) return DateTime.Parse((string)v, CultureInfo.CurrentCulture);   // as Jet reads a date string
            if (t == typeof(byte[]) || v.GetType() == t) return v;
            return Convert.ChangeType(v, t, CultureInfo.InvariantCulture);
        }

        public override Type GetFieldType(int ordinal)
        {
            Type t = Declared(ordinal);
            return t ?? (_inner.GetFieldType(ordinal) == typeof(long) ? typeof(int) : _inner.GetFieldType(ordinal));
        }

        public override int GetValues(object[] values)
        {
            int n = Math.Min(values.Length, FieldCount);
            for (int i = 0; i < n; i++) values[i] = GetValue(i);
            return n;
        }

        public override DataTable GetSchemaTable()
        {
            DataTable dt = _inner.GetSchemaTable();
            foreach (DataRow row in dt.Rows) row["DataType"] = GetFieldType((int)row["ColumnOrdinal"]);
            return dt;
        }

        public override object this[int ordinal] { get { return GetValue(ordinal); } }
        public override object this[string name] { get { return GetValue(GetOrdinal(name)); } }
        public override int Depth { get { return _inner.Depth; } }
        public override int FieldCount { get { return _inner.FieldCount; } }
        public override bool HasRows { get { return _inner.HasRows; } }
        public override bool IsClosed { get { return _inner.IsClosed; } }
        public override int RecordsAffected { get { return _inner.RecordsAffected; } }
        /// <summary>
        /// The typed getters convert the value with Convert instead of requiring the exact stored
        /// type. For example, GetInt64 on a Long column returns its Int32 value widened, and
        /// GetBoolean accepts any value Convert.ToBoolean can handle. OleDbDataReader does no such
        /// conversion and throws InvalidCastException on a type mismatch.
        /// </summary>
        public override bool GetBoolean(int ordinal) { return Convert.ToBoolean(GetValue(ordinal)); }
        public override byte GetByte(int ordinal) { return Convert.ToByte(GetValue(ordinal)); }
        public override long GetBytes(int ordinal, long dataOffset, byte[] buffer, int bufferOffset, int length) { return _inner.GetBytes(ordinal, dataOffset, buffer, bufferOffset, length); }
        public override char GetChar(int ordinal) { return _inner.GetChar(ordinal); }
        public override long GetChars(int ordinal, long dataOffset, char[] buffer, int bufferOffset, int length) { return _inner.GetChars(ordinal, dataOffset, buffer, bufferOffset, length); }
        /// <summary>
        /// Returns SQLite's declared column type, such as INTEGER or TEXT, rather than the OLE DB
        /// type names such as DBTYPE_I4 that OleDbDataReader gives.
        /// </summary>
        public override string GetDataTypeName(int ordinal) { return _inner.GetDataTypeName(ordinal); }
        public override DateTime GetDateTime(int ordinal) { return Convert.ToDateTime(GetValue(ordinal), CultureInfo.InvariantCulture); }
        public override decimal GetDecimal(int ordinal) { return Convert.ToDecimal(GetValue(ordinal), CultureInfo.InvariantCulture); }
        public override double GetDouble(int ordinal) { return Convert.ToDouble(GetValue(ordinal), CultureInfo.InvariantCulture); }
        public override float GetFloat(int ordinal) { return Convert.ToSingle(GetValue(ordinal), CultureInfo.InvariantCulture); }
        public override Guid GetGuid(int ordinal) { return _inner.GetGuid(ordinal); }
        public override short GetInt16(int ordinal) { return Convert.ToInt16(GetValue(ordinal), CultureInfo.InvariantCulture); }
        public override int GetInt32(int ordinal) { return Convert.ToInt32(GetValue(ordinal), CultureInfo.InvariantCulture); }
        public override long GetInt64(int ordinal) { return Convert.ToInt64(GetValue(ordinal), CultureInfo.InvariantCulture); }
        public override string GetName(int ordinal) { return _inner.GetName(ordinal); }
        public override int GetOrdinal(string name) { return _inner.GetOrdinal(name); }
        public override string GetString(int ordinal) { return Convert.ToString(GetValue(ordinal), CultureInfo.InvariantCulture); }
        public override bool IsDBNull(int ordinal) { return _inner.IsDBNull(ordinal); }
        public override bool NextResult() { return _inner.NextResult(); }
        public override bool Read() { return _inner.Read(); }
        public override void Close() { _inner.Close(); }
        public override IEnumerator GetEnumerator() { return new DbEnumerator(this); }
    }
}
