/*
 * Parses a SELECT and runs it either directly on the database behind the connection string or on
 * an SQLCE worker database. The direct path sends the caller's text, or a rendering with an ODBC
 * join escape, while the worker path reads the needed columns of each distinct table, loads them
 * under table-number-prefixed names, renders the query through a renamer that points each field at
 * its prefixed column, and runs it there. Both paths give a DataTable or an ADODB Recordset as
 * ReturnADODBRecordset says. The worker path sets static Utilities state and puts the execution
 * context back to Native when it ends.
 */
using System;
using System.Collections.Generic;
using System.Data;
using Evdavia.UNISQL;
using Evdavia.UNISQL.SQL_Patterns.SELECTPatterns;
using SQL_Planner.Interfaces;
using SQL_Planner.SQL_Patterns;
using SQL_Planner.SQL_Patterns.DatabasePatterns;

namespace SQL_Planner.SQL_Execution
{
    /// <summary>
    /// Runs a SELECT on the database of a connection string. A query that the database can run
    /// (no more LEFT JOINs than NumberOfLeftJoinsSupported) goes to it as it is; otherwise, when
    /// the worker database is allowed, the fields that the query uses are read table by table,
    /// copied into a worker database and the query, renamed for the worker tables, runs there.
    /// 022 makes this class by name from ALUNISQL.dll.
    /// </summary>
    public class SQLExecuter
    {
        private readonly string _connectionString;
        private readonly bool _workerDBAllowed;
        /// <summary>
        /// The worker database of the last worker run, kept when KeepWorkerDBAlive was set; only
        /// one is held, and it is deleted when the next worker run ends.
        /// </summary>
        private WorkerDB _keptWorkerDB;

        /// <summary>
        /// Read only on the worker path, where it adds a progress form.
        /// </summary>
        public bool Interactive { get; set; }
        public bool ReturnADODBRecordset { get; set; }
        public bool KeepWorkerDBAlive { get; set; }
        /// <summary>Joins sent to the database as they are go inside an ODBC {oj ...} escape.</summary>
        public bool ODBCStyleJoin { get; set; }
        /// <summary>
        /// Starts at 0, so with the worker database allowed any LEFT JOIN sends the query there.
        /// </summary>
        public int NumberOfLeftJoinsSupported { get; set; }

        public SQLExecuter(string connectionString, bool workerDBAllowed)
        {
            _connectionString = connectionString;
            _workerDBAllowed = workerDBAllowed;
        }

        /// <summary>
        /// Scans and parses a SELECT into its clauses.
        /// </summary>
        public static SELECTQuery Parse(string sql)
        {
            // TokenScanner2 gives the token list, PatternParser groups it into patterns and
            // clauses, and SELECTQuery takes the six clause objects as built.
            List<ISQLEater> tokens = new TokenScanner2().Parse(sql);
            PatternParser parser = new PatternParser(sql);
            parser.Parse(tokens);
            return new SELECTQuery(parser.SELECT, parser.FROM, parser.WHERE, parser.GROUPBY, parser.HAVING, parser.ORDERBY);
        }

        /// <summary>
        /// The rows as an ADODB Recordset when ReturnADODBRecordset is set, else as a DataTable.
        /// </summary>
        public object Execute(string sql)
        {
            SELECTQuery query = Parse(sql);
            int leftJoins = 0;
            foreach (ISQLPatternEater part in query.FROM.Items)
            {
                if (part is LEFTJOIN)
                    leftJoins++;
            }
            // The worker database is used only when it is allowed and the LEFT JOINs exceed the
            // limit. Example: limit 1 and two LEFT JOINs go to the worker; with the worker not
            // allowed the same query goes to the database directly.
            if (!_workerDBAllowed || leftJoins <= NumberOfLeftJoinsSupported)
                return ExecuteNative(ODBCStyleJoin && query.FROM.Tables.Count > 1 ? Render(query, null, true) : sql);
            return ExecuteOnWorkerDB(query);
        }

        private object ExecuteNative(string sql)
        {
            FENVELIN.CData cdata = new FENVELIN.CData(_connectionString);
            DataTable dt = new DataTable();
            using (IDataReader reader = cdata.GetDataReader(sql))
                dt.Load(reader);
            cdata.DisConnect();
            // The cast to object gives both branches of the conditional one type.
            return ReturnADODBRecordset ? (object)ToRecordset(dt) : dt;
        }

        /// <summary>
        /// Builds an in-memory recordset whose fields are all nullable adVariant with the
        /// DataTable's column names, so column types are not carried over.
        /// </summary>
        private static ADODB.Recordset ToRecordset(DataTable dt)
        {
            ADODB.Recordset rs = new ADODB.Recordset();
            foreach (DataColumn col in dt.Columns)
                rs.Fields.Append(col.ColumnName, ADODB.DataTypeEnum.adVariant, 0, ADODB.FieldAttributeEnum.adFldIsNullable, null);
            // Type.Missing for source and connection opens it without a connection, as a static
            // cursor that accepts added rows.
            rs.Open(Type.Missing, Type.Missing, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockOptimistic, 0);
            object[] names = new object[dt.Columns.Count];
            for (int i = 0; i < names.Length; i++)
                names[i] = dt.Columns[i].ColumnName;
            foreach (DataRow row in dt.Rows)
            {
                object[] values = row.ItemArray;
                for (int i = 0; i < values.Length; i++)
                {
                    // DBNull becomes null before the values go to the recordset.
                    if (values[i] == DBNull.Value)
                        values[i] = null;
                }
                rs.AddNew(Type.Missing, Type.Missing);
                // Update with the name and value arrays writes every field of the new row in one
                // call.
                rs.Update(names, values);
            }
            // MoveFirst raises an error in ADO on an empty recordset, so it is only called when
            // there are rows.
            if (dt.Rows.Count > 0)
                rs.MoveFirst();
            return rs;
        }

        private object ExecuteOnWorkerDB(SELECTQuery query)
        {
            // Aliases and table names both lead to the table's real name.
            Dictionary<string, string> realName = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
            // Each real table appears once, case-insensitively, in first-met order; its index is
            // the number that prefixes its columns. Example: FROM Orders o JOIN Orders p gives one
            // entry, Orders, at index 0.
            List<TABLESPECIFIER> workerTables = new List<TABLESPECIFIER>();
            foreach (TABLESPECIFIER table in query.FROM.Tables)
            {
                realName[table.TableName] = table.TableName;
                if (!string.IsNullOrEmpty(table.AliasName))
                    realName[table.AliasName] = table.TableName;
                if (!workerTables.Exists(t => string.Equals(t.TableName, table.TableName, StringComparison.OrdinalIgnoreCase)))
                    workerTables.Add(new TABLESPECIFIER { TableName = table.TableName });
            }
            // These fields decide which columns each table contributes to the worker database.
            List<TABLEFIELDSPECIFIER> fields = new List<TABLEFIELDSPECIFIER>(query.FieldsInvolved);
            fields.AddRange(query.GROUPBY.FieldsInvolved);
            fields.AddRange(query.HAVING.FieldsInvolved);
            fields.AddRange(query.ORDERBY.FieldsInvolved);
            // A bare * or any Table.* in the SELECT list makes every table be read with *, not
            // only the table named.
            bool allFields = query.SELECT.ALLFIELDS != null || query.SELECT.Items.Exists(p => p is ALLTABLEFIELDS);

            WorkerDB worker = new WorkerDB("SQLCE");
            // This static value is not reset in finally, so it stays set after the call.
            Utilities.WorkerDBType = worker.DBType;
            if (Interactive)
            {
                worker.Interactive = true;
                worker.ProgressForm = new Evdavia.UNISQL.GUI.fmProgress();
            }
            FENVELIN.CData cdata = new FENVELIN.CData(_connectionString);
            try
            {
                foreach (TABLESPECIFIER table in workerTables)
                {
                    List<string> names = new List<string>();
                    foreach (TABLEFIELDSPECIFIER field in fields)
                    {
                        string real;
                        // A field counts for this table when its table name or alias leads to this
                        // real table through realName.
                        if (realName.TryGetValue(field.TableName, out real) && string.Equals(real, table.TableName, StringComparison.OrdinalIgnoreCase)
                            && !names.Exists(n => string.Equals(n, field.FieldName, StringComparison.OrdinalIgnoreCase)))
                            names.Add(Utilities.WrapSQLTableOrField(field.FieldName));
                    }
                    // Example: fields o.Code and o.Qty on Orders give SELECT Code, Qty FROM
                    // Orders, with names wrapped; no known fields, or allFields, read the table
                    // with *.
                    string tableSQL = "SELECT " + (allFields || names.Count == 0 ? "*" : string.Join(", ", names)) + " FROM " + Utilities.WrapSQLTableOrField(table.TableName);
                    DataTable dt = new DataTable();
                    using (IDataReader reader = cdata.GetDataReader(tableSQL))
                        dt.Load(reader);
                    // The columns that actually came back, not the requested names, define the
                    // worker table.
                    List<TABLEFIELDSPECIFIER> selected = new List<TABLEFIELDSPECIFIER>();
                    foreach (DataColumn col in dt.Columns)
                        selected.Add(new TABLEFIELDSPECIFIER { TableName = table.TableName, FieldName = col.ColumnName });
                    // The renamer below writes each field as its table's index in workerTables,
                    // "_" and the field name, so the worker columns must carry that same prefix.
                    worker.CreateTableFromDataTableUsingTableNumberPrefixedNames(dt, table.TableName, selected, workerTables);
                    dt.Dispose();
                }
                // Every table is copied by now; the query itself runs only against the worker
                // database.
                cdata.DisConnect();

                // The finally block sets this back to Native even when the worker query fails.
                Utilities.CurrentSQLExecutionContext = Utilities.SQLExecutionContext.WorkerDB;
                // Keeps the table name or alias as qualifier and swaps the field for its prefixed
                // worker column, adding AS and the alias when the field has one. Example: o.Code
                // with Orders at index 0 becomes the wrapped o, ".", and the wrapped 0_Code. Every
                // part passed here has to be a TABLEFIELDSPECIFIER.
                Utilities.Renamer renamer = delegate (ISQLPatternEater part)
                {
                    TABLEFIELDSPECIFIER field = (TABLEFIELDSPECIFIER)part;
                    int index = workerTables.FindIndex(t => string.Equals(t.TableName, realName[field.TableName], StringComparison.OrdinalIgnoreCase));
                    return Utilities.WrapSQLTableOrField(field.TableName) + "." + Utilities.WrapSQLTableOrField(index + "_" + field.FieldName)
                        + (string.IsNullOrEmpty(field.Alias) ? "" : " AS " + Utilities.WrapSQLTableOrField(field.Alias));
                };
                // The fields of the SELECT list take the names the direct path gives: the alias, a table field's name or the
                // text as the query writes it, a name met before numbered on as a DataTable numbers it ("Name1").
                List<string> columns = new List<string>();
                foreach (ISQLPatternEater part in query.SELECT.Items)
                {
                    IOperand item = part as IOperand;
                    // Parts that are not operands get no column name.
                    if (item == null)
                        continue;
                    string name = !string.IsNullOrEmpty(item.Alias) ? item.Alias : part is TABLEFIELDSPECIFIER ? ((TABLEFIELDSPECIFIER)part).FieldName : Written(part);
                    item.Alias = name;
                    // The alias is written onto the parsed item, so the rendered query names each
                    // column with AS. Example: unaliased a.Code, b.Code and c.Code become Code,
                    // Code1 and Code2.
                    for (int n = 1; columns.Exists(c => string.Equals(c, item.Alias, StringComparison.OrdinalIgnoreCase)); n++)
                        item.Alias = name + n;
                    columns.Add(item.Alias);
                }
                // Rendered without the ODBC join escape.
                string workerSQL = Render(query, renamer, false);
                if (ReturnADODBRecordset)
                {
                    ADODB.Recordset rs = (ADODB.Recordset)worker.ExecuteADODBQuery(workerSQL);
                    if (rs.RecordCount > 0)
                        rs.MoveFirst();
                    return rs;
                }
                // The columns that * brings carry their table's number ("0_Code"): it is dropped where the name is free.
                DataTable result = worker.ExecuteQuery(workerSQL);
                foreach (DataColumn col in result.Columns)
                {
                    // Example: with three worker tables, "0_Code" becomes "Code" unless a Code
                    // column already exists; "5_Total" keeps its name, and a name starting with
                    // "_" is never cut.
                    int cut = col.ColumnName.IndexOf('_');
                    int number;
                    if (cut > 0 && int.TryParse(col.ColumnName.Substring(0, cut), out number) && number < workerTables.Count
                        && !result.Columns.Contains(col.ColumnName.Substring(cut + 1)))
                        col.ColumnName = col.ColumnName.Substring(cut + 1);
                }
                return result;
            }
            finally
            {
                // Cleanup order: context back to Native, progress form disposed, the previously
                // kept worker deleted, then this run's worker either kept or deleted.
                Utilities.CurrentSQLExecutionContext = Utilities.SQLExecutionContext.Native;
                if (worker.ProgressForm != null)
                    worker.ProgressForm.Dispose();
                if (_keptWorkerDB != null)
                    _keptWorkerDB.Delete();
                _keptWorkerDB = null;
                if (KeepWorkerDBAlive)
                    _keptWorkerDB = worker;
                else
                    worker.Delete();
            }
        }

        /// <summary>
        /// A part's text as the query writes it, which the database names an unaliased column by.
        /// </summary>
        private static string Written(object part)
        {
            // Rebuilds the text recursively, from patterns through their consumed parts down to
            // the eaten text of each token, concatenated with nothing between them.
            if (part is PatternBase)
                return string.Concat(((PatternBase)part).ConsumedParts.ConvertAll(Written));
            if (part is ISQLPatternEater)
                return string.Concat(((ISQLPatternEater)part).AtePortion.ConvertAll(Written));
            return ((ISQLEater)part).AtePortion;
        }

        /// <summary>
        /// Writes the query back out as SQL, with renamer naming the table fields.
        /// </summary>
        public static string Render(SELECTQuery query, Utilities.Renamer renamer, bool odbcJoins)
        {
            // TOP and DISTINCT parts are skipped here and written in their SQL places from
            // query.SELECT.DISTINCT and TOP.
            List<string> items = new List<string>();
            foreach (ISQLPatternEater part in query.SELECT.Items)
            {
                if (!(part is TOP_N) && !(part is DISTINCT))
                    items.Add(Utilities.GetCorrectToString(part, renamer));
            }
            string sql = "SELECT " + (query.SELECT.DISTINCT != null ? "DISTINCT " : "") + (query.SELECT.TOP != null ? query.SELECT.TOP.ToString() + " " : "") + string.Join(", ", items);
            string from = query.FROM.ToString(renamer);
            // Needs a non-empty FROM clause: an empty clause renders as "" and Substring would
            // throw. Example: " FROM a LEFT JOIN b ON ..." becomes " FROM {oj a LEFT JOIN b ON
            // ...}".
            if (odbcJoins)
                from = " FROM {oj " + from.Substring(" FROM ".Length) + "}";
            sql += from;
            List<string> where = new List<string>();
            foreach (ISQLPatternEater part in query.WHERE.Items)
                where.Add(Utilities.GetCorrectToString(part, renamer));
            if (where.Count > 0)
                sql += " WHERE " + string.Join(" ", where);
            // Each of these clauses brings its own leading space, or "" when it is empty.
            return sql + query.GROUPBY.ToString(renamer) + query.HAVING.ToString(renamer) + query.ORDERBY.ToString(renamer);
        }
    }
}
