// Stands in for ADODB (ActiveX Data Objects, COM): a Connection that hands the SQL to the
// ADO.NET provider that its OLE DB provider name stands for (SQL Server Compact, Jet through the
// Jet stand-in System.Data.Jet), a Command with its ? parameters, and the enums the code uses.
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;

namespace ADODB
{
    public class Connection
    {
        private DbConnection _db;

        public string ConnectionString { get; set; }

        public int CommandTimeout { get; set; } = 30;

        /// <summary>
        /// "Provider=Microsoft.SQLSERVER.CE.OLEDB..." opens the SQL Server Compact database (its
        /// ADO.NET classes, System.Data.SqlServerCe, take the same string without Provider); a Jet
        /// string opens its file through the Jet stand-in (System.Data.Jet, beside this assembly).
        /// </summary>
        public void Open()
        {
            Type jet = Type.GetType("System.Data.Jet.JetConnection, System.Data.Jet", false);
            if (jet != null && (bool)jet.GetMethod("IsJet").Invoke(null, new object[] { ConnectionString }))
            {
                _db = (DbConnection)Activator.CreateInstance(jet, ConnectionString);
                _db.Open();
                return;
            }
            var b = new DbConnectionStringBuilder { ConnectionString = ConnectionString };
            object provider;
            b.TryGetValue("Provider", out provider);
            if (!Convert.ToString(provider).StartsWith("Microsoft.SQLSERVER.CE.OLEDB", StringComparison.OrdinalIgnoreCase))
                throw new NotSupportedException("Provider cannot be found. It may not be properly installed. (" + provider + ")");
            b.Remove("Provider");
            Type t = Type.GetType("System.Data.SqlServerCe.SqlCeConnection, System.Data.SqlServerCe", true);
            _db = (DbConnection)Activator.CreateInstance(t);
            _db.ConnectionString = b.ConnectionString;
            _db.Open();
        }

        public void Close()
        {
            if (_db != null) _db.Close();
            _db = null;
        }

        /// <summary>Runs the SQL and hands back its rows as a recordset.</summary>
        public Recordset Execute(string CommandText)
        {
            var rs = new Recordset { ActiveConnection = this };
            Fill(rs, CommandText);
            return rs;
        }

        /// <summary>Runs the SQL, its ? marks bound to the parameters' values in order, into the recordset.</summary>
        internal void Fill(Recordset rs, string sql, Parameters parameters = null)
        {
            using (DbCommand cmd = _db.CreateCommand())
            {
                cmd.CommandText = sql;
                cmd.CommandTimeout = CommandTimeout;
                if (parameters != null)
                    foreach (Parameter p in parameters.Items)
                    {
                        DbParameter dp = cmd.CreateParameter();
                        dp.Value = p.Value ?? DBNull.Value;
                        cmd.Parameters.Add(dp);
                    }
                using (DbDataReader r = cmd.ExecuteReader())
                {
                    DataTable schema = r.GetSchemaTable();
                    for (int i = 0; i < r.FieldCount; i++)
                    {
                        Type ft = r.GetFieldType(i);
                        bool nullable = schema == null || !(schema.Rows[i]["AllowDBNull"] is bool) || (bool)schema.Rows[i]["AllowDBNull"];
                        rs.Fields.Append(r.GetName(i), TypeOf(ft), ft == typeof(string) ? 536870910 : 8, nullable ? FieldAttributeEnum.adFldIsNullable : 0, null);
                    }
                    while (r.Read())
                    {
                        object[] row = new object[r.FieldCount];
                        r.GetValues(row);
                        for (int i = 0; i < row.Length; i++)
                            if (row[i] is DBNull) row[i] = null;
                        rs.Rows.Add(row);
                    }
                }
            }
        }

        private static DataTypeEnum TypeOf(Type t)
        {
            if (t == typeof(int)) return DataTypeEnum.adInteger;
            if (t == typeof(short)) return DataTypeEnum.adSmallInt;
            if (t == typeof(long)) return DataTypeEnum.adBigInt;
            if (t == typeof(byte)) return DataTypeEnum.adUnsignedTinyInt;
            if (t == typeof(bool)) return DataTypeEnum.adBoolean;
            if (t == typeof(double)) return DataTypeEnum.adDouble;
            if (t == typeof(float)) return DataTypeEnum.adSingle;
            if (t == typeof(decimal)) return DataTypeEnum.adNumeric;
            if (t == typeof(DateTime)) return DataTypeEnum.adDBTimeStamp;
            if (t == typeof(string)) return DataTypeEnum.adVarWChar;
            return DataTypeEnum.adVariant;
        }
    }

    /// <summary>SQL text to run on a connection (a recordset's Open takes it as its source), with the values of its ? marks.</summary>
    public class Command
    {
        public object ActiveConnection { get; set; }
        public string CommandText { get; set; }
        public int CommandTimeout { get; set; } = 30;
        public object CommandType { get; set; } = CommandTypeEnum.adCmdText;
        public Parameters Parameters { get; } = new Parameters();

        public Parameter CreateParameter(string Name, DataTypeEnum Type, ParameterDirectionEnum Direction, int Size, object Value)
        {
            // Only input parameters are used, and their values are bound as they are given.
            return new Parameter { Value = Value };
        }
    }

    /// <summary>A command's parameters, in the order of its ? marks.</summary>
    public class Parameters
    {
        internal readonly List<Parameter> Items = new List<Parameter>();

        public void Append(object Object) => Items.Add((Parameter)Object);
    }

    public class Parameter
    {
        public object Value { get; set; }
    }

    public enum DataTypeEnum
    {
        adSmallInt = 2, adInteger = 3, adSingle = 4, adDouble = 5, adDate = 7, adBoolean = 11, adVariant = 12,
        adUnsignedTinyInt = 17, adBigInt = 20, adNumeric = 131, adDBDate = 133, adDBTime = 134, adDBTimeStamp = 135, adVarWChar = 202
    }

    public enum FieldAttributeEnum { adFldIsNullable = 32 }

    public enum CursorLocationEnum { adUseServer = 2, adUseClient = 3 }

    public enum CursorTypeEnum { adOpenStatic = 3 }

    public enum LockTypeEnum { adLockReadOnly = 1, adLockOptimistic = 3 }

    public enum CommandTypeEnum { adCmdText = 1 }

    public enum ParameterDirectionEnum { adParamInput = 1 }
}
