/*
 * Creates a throwaway worker database in a per-user temporary folder, loads DataTables into it as
 * tables, queries it, and returns query results either as DataTables or as disconnected ADODB
 * recordsets. The constructor stores the type and builds the file at once. For "SQLCE" it also
 * opens _conn, which every later query and table-copy method uses; for "ACCESS" only the file path
 * and _workerADODBConnStr are set. Table copies get column types from GetFieldSQLDefinition,
 * insert every row, then try to index each column, reporting through ProgressForm when Interactive
 * is true. ExecuteADODBQuery empties all tables, so it consumes the worker data, and Delete closes
 * the connection and removes the file.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Data;
using System.Data.Common;
using System.Data.SqlServerCe;
using System.IO;
using SQL_Planner.SQL_Patterns;
using System.Data.OleDb;
using System.Data.Odbc;
using System.Reflection;
using System.Globalization;
using System.Windows.Forms;
using ADODB;

namespace SQL_Planner.SQL_Execution
{
    /// <summary>
    /// Owns one worker database for its lifetime. The type, connection, file path and connection
    /// string are set once during construction and read by every other method, so a fresh database
    /// needs a new instance.
    /// </summary>
    class WorkerDB
    {
        /// <summary>
        /// Connection string passed to ODBC in CreateTablesFromDataTable and to ADODB in
        /// ExecuteADODBQuery. For "ACCESS" it names the Access ODBC driver, for "SQLCE" the SQL
        /// Server Compact 3.5 OLE DB provider, and for "SQLITE" it stays null.
        /// </summary>
        private string _workerADODBConnStr = null;
        /// <summary>
        /// Exact, case-sensitive type key compared against "ACCESS", "SQLCE" and "SQLITE"; any
        /// other value makes the constructor throw.
        /// </summary>
        private string _dbType = "";
        /// <summary>
        /// Full path of the created .mdb or .sdf file, removed by Delete; null for "SQLITE" because
        /// no file is made.
        /// </summary>
        private string _workerDBFile = null;
        /// <summary>
        /// Open connection kept for the whole life of the instance. Only the SQLCE branch of
        /// creation assigns it, so methods that call _conn.CreateCommand need a "SQLCE" worker.
        /// </summary>
        private DbConnection _conn = null;
        /// <summary>
        /// When true, the table-copy methods show a cancel button, report percentages and stop
        /// inserting on cancel, so ProgressForm must be set first.
        /// </summary>
        private bool _interactive = false;
        private Evdavia.UNISQL.GUI.fmProgress _progressForm = null;
        
        internal bool Interactive { get { return _interactive; } set { _interactive = value; } }
        /// <summary>
        /// Progress window driven by the table-copy methods. It is only touched when Interactive is
        /// true, so it can remain null otherwise.
        /// </summary>
        internal Evdavia.UNISQL.GUI.fmProgress ProgressForm { get { return _progressForm; } set { _progressForm = value; } }

        /// <summary>
        /// Returns the type key given to the constructor. There is no setter because the file and
        /// connection were built for that type.
        /// </summary>
        internal string DBType
        {
            get { return _dbType; }
        }

        /// <summary>
        /// Builds the database immediately, so construction can throw. An unknown type raises
        /// "Unknown worker db type specified", and a SQL Server Compact failure raises an exception
        /// carrying the engine's message.
        /// </summary>
        public WorkerDB(string dbType)
        {
            _dbType = dbType;
            CreateWorkerDB();
        }

        /// <summary>
        /// Releases the worker database. For "SQLITE" only the connection is closed. For the
        /// file-based types closing is attempted and any error is swallowed, including the one
        /// raised when no connection was ever opened, so that the file is still deleted.
        /// </summary>
        public void Delete()
        {
            if (_dbType == "SQLITE")
            {
                _conn.Close();
            }
            else
            {
                try { _conn.Close(); }
                catch { }
                // The existence check makes a repeated Delete call harmless once the file is gone.
                if (File.Exists(_workerDBFile))
                    File.Delete(_workerDBFile);
            }
        }

        /// <summary>
        /// Per-user folder under local application data that holds worker files and SQL Server
        /// Compact temporary files. It is returned without a trailing separator, so callers join
        /// names with a leading backslash.
        /// </summary>
        private string GetTempFilePath()
        {
            string tempFolder = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) + @"\Evdavia (Pty) Ltd\TempFiles";
            return tempFolder;
        }

        /// <summary>
        /// Removes leftovers of earlier runs from the temp folder: any *.tmp file and any
        /// alcworker_*.sdf database. SQL Server Compact writes its .tmp files here because of the
        /// Temp File Directory setting. Access .mdb worker files do not match the pattern. GetFiles
        /// throws when the folder does not exist yet, and the callers absorb that.
        /// </summary>
        private void DeleteAnyOldDBAndTempFiles()
        {
            DirectoryInfo di = new DirectoryInfo(GetTempFilePath());
            FileInfo[] files = di.GetFiles();
            foreach(FileInfo fi in files)
            {
                if (fi.Name.EndsWith(".tmp") || (fi.Name.StartsWith("alcworker_") && fi.Name.EndsWith(".sdf")))
                {
                    // Age is measured from the creation time, and the check reads the Hours
                    // component of the span. A file created 5 hours 10 minutes ago gives 5 and is
                    // deleted; one that is 3 hours 59 minutes old gives 3 and is kept.
                    TimeSpan ts = DateTime.Now - fi.CreationTime;
                    if (ts.Hours >= 4)
                    {
                        // A file still held open, such as the database of another live worker,
                        // cannot be deleted. The error is ignored and the scan continues.
                        try { fi.Delete();}
                        catch { ;}
                    }
                }
            }
        }

        /// <summary>
        /// Creation always goes through the SqlCe-based path. The ADOX/OLE DB variant below builds
        /// the same files but opens an OleDbConnection instead.
        /// </summary>
        private void CreateWorkerDB()
        {
            CreateWorkerDB_SQLCEWAY();
        }

        /// <summary>
        /// Prepares the temp folder and creates the file for the chosen type. Cleanup runs first so
        /// that stale files are cleared before the new name is generated.
        /// </summary>
        private void CreateWorkerDB_SQLCEWAY()
        {
            // Cleanup is best-effort. On the very first run the folder does not exist yet and
            // GetFiles throws, and that must not stop creation.
            try { DeleteAnyOldDBAndTempFiles(); }
            catch { ;}

            string executableFolder = new FileInfo(System.Reflection.Assembly.GetExecutingAssembly().Location).Directory.FullName;
            string tempFolder = GetTempFilePath();
            if (!Directory.Exists(tempFolder))
                Directory.CreateDirectory(tempFolder);

            // Access: an empty .mdb is created through the ADOX.Catalog COM class, bound late by
            // ProgID so no interop reference is needed. No connection is opened here; later access
            // goes through _workerADODBConnStr.
            if (_dbType == "ACCESS")
            {
                Type t = Type.GetTypeFromProgID("ADOX.Catalog");
                object o = Activator.CreateInstance(t);
                // The tick count makes each name unique per creation, e.g. alcworker_<ticks>.mdb,
                // so several workers can share the folder.
                string workerDBFile = tempFolder + @"\alcworker_" + DateTime.Now.Ticks + ".mdb";
                _workerDBFile = workerDBFile;
                // This Jet OLE DB string, with an empty database password, is used only for ADOX
                // Create. The stored string uses the Access ODBC driver for the same file.
                string dbConnString = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" + workerDBFile + ";Jet OLEDB:Database Password=";
                object[] args = new object[] { dbConnString };
                t.InvokeMember("Create", BindingFlags.InvokeMethod, null, o, args);
                _workerADODBConnStr = "Driver={Microsoft Access Driver (*.mdb)};Dbq=" + workerDBFile + ";Uid=;Pwd=;";
            }
            else if (_dbType == "SQLCE")
            {
                try
                {
                    // The alcworker_ prefix and .sdf extension match the pattern that
                    // DeleteAnyOldDBAndTempFiles removes once the file is old enough.
                    string workerDBFile = tempFolder + @"\alcworker_" + DateTime.Now.Ticks + ".sdf";
                    _workerDBFile = workerDBFile;
                    // OLE DB form of the settings, stored for ADODB and ODBC consumers. The size
                    // limits are in megabytes and the autoshrink threshold is a percentage. The
                    // temp directory points at the worker folder so the engine's .tmp files fall
                    // under the cleanup.
                    string connectionStr = string.Format("Provider={0};Data Source={1};SSCE:Temp File Max Size=4050;SSCE:Max Database Size=4050;SSCE:Autoshrink Threshold=100;SSCE:Temp File Directory={2};", "Microsoft.SQLSERVER.CE.OLEDB.3.5", workerDBFile, tempFolder);
                    
                    _workerADODBConnStr = connectionStr;
                    
                    // The same settings without the Provider key, which is the form SqlCeEngine
                    // and SqlCeConnection accept.
                    string connectionStrx = string.Format("Data Source={0};SSCE:Temp File Max Size=4050;SSCE:Max Database Size=4050;SSCE:Autoshrink Threshold=100;SSCE:Temp File Directory={1};", workerDBFile, tempFolder);
                    SqlCeEngine engine = new SqlCeEngine(connectionStrx);
                    // CreateDatabase writes the new empty .sdf. It fails if the file already
                    // exists, which the tick-based name avoids.
                    engine.CreateDatabase();
                    _conn = new SqlCeConnection();
                    _conn.ConnectionString = connectionStrx;
                    // The connection stays open until Delete, and all queries and table copies run
                    // over it.
                    _conn.Open();
                }
                catch (Exception ex)
                {
                    // Every failure is rethrown as a plain Exception whose message carries the
                    // original text. When reflection wrapped the error, the inner message is
                    // appended, because the outer one only says that an invocation failed. The
                    // original exception object is not attached.
                    string errorMessage = "Failed to create SQL Compact Edition database\r\n\r\nError: " + ex.Message;
                    if (ex is TargetInvocationException)
                    {
                        errorMessage += "\r\n\r\n" + ex.InnerException.Message;
                    }

                    throw new Exception(errorMessage);
                }
            }
            else if (_dbType == "SQLITE")
            { }
            else
                throw new Exception("Unknown worker db type specified");
        }

        /// <summary>
        /// Alternative creation path for SQL Server Compact. The .sdf is created through ADOX with
        /// the OLE DB provider string and opened as an OleDbConnection, which the *_OLEDBWAY query
        /// method expects. The Access and SQLITE branches match the SqlCe path.
        /// </summary>
        private void CreateWorkerDB_OLEDBWAY()
        {
            try { DeleteAnyOldDBAndTempFiles(); }
            catch { ;}

            string executableFolder = new FileInfo(System.Reflection.Assembly.GetExecutingAssembly().Location).Directory.FullName;
            string tempFolder = GetTempFilePath();
            if (!Directory.Exists(tempFolder))
                Directory.CreateDirectory(tempFolder);

            if (_dbType == "ACCESS")
            {
                Type t = Type.GetTypeFromProgID("ADOX.Catalog");
                object o = Activator.CreateInstance(t);
                string workerDBFile = tempFolder + @"\alcworker_" + DateTime.Now.Ticks + ".mdb";
                _workerDBFile = workerDBFile;
                string dbConnString = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" + workerDBFile + ";Jet OLEDB:Database Password=";
                object[] args = new object[] { dbConnString };
                t.InvokeMember("Create", BindingFlags.InvokeMethod, null, o, args);
                _workerADODBConnStr = "Driver={Microsoft Access Driver (*.mdb)};Dbq=" + workerDBFile + ";Uid=;Pwd=;";
            }
            else if (_dbType == "SQLCE")
            {
                try
                {
                    string workerDBFile = tempFolder + @"\alcworker_" + DateTime.Now.Ticks + ".sdf";
                    _workerDBFile = workerDBFile;
                    string connectionStr = string.Format("Provider={0};Data Source={1};SSCE:Temp File Max Size=4050;SSCE:Max Database Size=4050;SSCE:Autoshrink Threshold=100;SSCE:Temp File Directory={2};", "Microsoft.SQLSERVER.CE.OLEDB.3.5", workerDBFile, tempFolder);
                    _workerADODBConnStr = connectionStr;

                    // ADOX.Catalog.Create takes an OLE DB connection string and creates the file
                    // it names, here through the SQL Server Compact 3.5 provider.
                    Type t = Type.GetTypeFromProgID("ADOX.Catalog");
                    object o = Activator.CreateInstance(t);
                    object[] args = new object[] { connectionStr };
                    t.InvokeMember("Create", BindingFlags.InvokeMethod, null, o, args);
                    // Opening the same string through OleDbConnection gives the connection type
                    // that GetWorkerDataTable_OLEDBWAY's OleDbCommand cast expects.
                    _conn = new OleDbConnection();
                    _conn.ConnectionString = connectionStr;
                    _conn.Open();
                }
                catch (Exception ex)
                {
                    string errorMessage = "Failed to create SQL Compact Edition database\r\n\r\nError: " + ex.Message;
                    if (ex is TargetInvocationException)
                    {
                        errorMessage += "\r\n\r\n" + ex.InnerException.Message;
                    }

                    throw new Exception(errorMessage);
                }
            }
            else if (_dbType == "SQLITE")
            { }
            else
                throw new Exception("Unknown worker db type specified");
        }

        /// <summary>
        /// Writes the rows of dataTable into one or more tables named by selectedFields. It uses
        /// literal SQL over a separate ODBC connection opened on _workerADODBConnStr and closed by
        /// the using declaration. Column k of dataTable must correspond to selectedFields[k]: that
        /// field's TableName picks the target table and its FieldName the column name.
        /// </summary>
        public void CreateTablesFromDataTable(DataTable dataTable, List<SQL_Planner.SQL_Patterns.DatabasePatterns.TABLEFIELDSPECIFIER> selectedFields)
        {
            using OdbcConnection newconn = new OdbcConnection(_workerADODBConnStr);
            newconn.Open();

            // Collects distinct table names in first-seen order, compared case-sensitively; e.g.
            // fields from A, B, A give tables A then B.
            List<string> tableNames = new List<string>();
            foreach (SQL_Planner.SQL_Patterns.DatabasePatterns.TABLEFIELDSPECIFIER tfs in selectedFields)
            {
                if (tableNames.IndexOf(tfs.TableName) < 0)
                    tableNames.Add(tfs.TableName);
            }

            foreach (string tablename in tableNames)
            {
                string table = tablename;
                string sql = "CREATE TABLE [" + table + "] (";
                string fields = "";
                // Walks all selected fields and keeps those of the current table, so a table's
                // columns keep their relative order from selectedFields.
                for (int ctr = 0; ctr < selectedFields.Count; ctr++)
                {
                    if (selectedFields[ctr].TableName != table)
                        continue;

                    DataColumn col = dataTable.Columns[ctr];
                    if (fields != "")
                        fields += ",";

                    // Uses fixed Jet-style types whatever _dbType is: strings become TEXT(255),
                    // integer types LONG, floating and decimal types Double, dates Date and
                    // booleans BIT, each nullable.
                    if (col.DataType == typeof(string))
                        fields += string.Format("[{0}] TEXT({1}) NULL", selectedFields[ctr].FieldName, 255);
                    if (col.DataType == typeof(short) || col.DataType == typeof(int) || col.DataType == typeof(long) || col.DataType == typeof(byte))
                        fields += string.Format("[{0}] LONG NULL", selectedFields[ctr].FieldName);
                    if (col.DataType == typeof(double) || col.DataType == typeof(float) || col.DataType == typeof(decimal))
                        fields += string.Format("[{0}] Double NULL", selectedFields[ctr].FieldName);
                    if (col.DataType == typeof(DateTime))
                        fields += string.Format("[{0}] Date NULL", selectedFields[ctr].FieldName);
                    if (col.DataType == typeof(bool))
                        fields += string.Format("[{0}] BIT NULL", selectedFields[ctr].FieldName);
                }
                sql += fields + ")";

                //create the table
                OdbcCommand cmdx = newconn.CreateCommand();
                cmdx.CommandText = sql;
                cmdx.ExecuteNonQuery();
            }

            //fill the db
            foreach (DataRow row in dataTable.Rows)
            {
                // Each source row becomes one INSERT per table carrying only that table's fields,
                // so 3 rows split over 2 tables issue 6 statements.
                foreach (string tablename in tableNames)
                {
                    string table = tablename;
                    string sql = "INSERT INTO [" + table + "]";
                    string values = "";
                    string cols = "";
                    for (int ctr = 0; ctr < selectedFields.Count; ctr++)
                    {
                        if (selectedFields[ctr].TableName != table)
                            continue;

                        if (cols != "")
                        { cols += ","; }
                        cols += "[" + selectedFields[ctr].FieldName + "]";

                        if (values != "")
                            values += ",";

                        // Values are embedded as SQL literals. DBNull becomes NULL. Strings are
                        // quoted, with embedded single quotes doubled and NUL characters removed.
                        // Other non-date values use the invariant culture, so 1.5 stays 1.5 rather
                        // than 1,5, and booleans become True or False.
                        if (row[ctr] == DBNull.Value)
                            values += "NULL";
                        else
                            if (dataTable.Columns[ctr].DataType == typeof(DateTime))
                            {
                                // Access reads dates between # signs in yyyy-MM-dd HH:mm:ss form.
                                // Other engines get a quoted dd/MMM/yyyy HH:mm:ss string,
                                // formatted with the invariant culture so month abbreviations are
                                // English whatever the machine settings.
                                if (_dbType == "ACCESS")
                                    values += "#" + ((DateTime)row[ctr]).ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture) + "#";
                                else
                                {
                                    DateTime dt = (DateTime)row[ctr];
                                    values += "'" + dt.ToString("dd/MMM/yyyy HH:mm:ss", CultureInfo.InvariantCulture) + "'";
                                }
                            }
                            else
                                if (dataTable.Columns[ctr].DataType == typeof(string))
                                    values += "'" + row[ctr].ToString().Replace("'", "''").Replace("\0", "") + "'";
                                else
                                    values += Convert.ToString(row[ctr], CultureInfo.InvariantCulture);
                    }
                    // The explicit column list means the INSERT does not depend on the physical
                    // column order of the created table.
                    sql += "(" + cols + ") VALUES(" + values + ")";

                    OdbcCommand cmdx = newconn.CreateCommand();
                    cmdx.CommandText = sql;
                    cmdx.ExecuteNonQuery();
                }
            }
        }

        /// <summary>
        /// Returns the position of tableName in queryTables, comparing upper-cased names so case
        /// does not matter; the first match wins. The position becomes the column prefix, so a
        /// field of the table at index 2 is stored as 2_FieldName. An unknown name throws, which
        /// aborts the table creation.
        /// </summary>
        private int GetTableIndex(string tableName, List<SQL_Planner.SQL_Patterns.DatabasePatterns.TABLESPECIFIER> queryTables)
        {
            for (int ctr = 0; ctr < queryTables.Count; ctr++)
            {
                if (queryTables[ctr].TableName.ToUpper() == tableName.ToUpper())
                {
                    return ctr;
                }
            }
            throw new Exception("Couldn't find table name ["+tableName+"] (GetTableIndex)");
        }

        /// <summary>
        /// Builds a nullable column definition for col under nameForColumn. Access gets Jet types:
        /// TEXT(255), LONG for every integer size, Double and Date. Other types get SQL Server
        /// Compact types that keep the integer width (smallint, int, bigint, tinyint),
        /// numeric(30,5) for all fractional types, and datetime. Booleans become int in both cases,
        /// matching the 1/0 values the insert code writes. Any other .NET type throws before the
        /// table is created.
        /// </summary>
        private string GetFieldSQLDefinition(DataColumn col, string nameForColumn)
        {
            string fieldDef = "";
            if (col.DataType == typeof(string))
            {
                if (_dbType == "ACCESS")
                {
                    fieldDef = string.Format("[{0}] TEXT({1}) NULL", nameForColumn, 255);
                }
                else
                {
                    // The width is the longest string this column holds across all rows of its
                    // table. DBNull converts to an empty string and is ignored, so values 'ab',
                    // null and 'abcde' give nvarchar(5).
                    int maxLength = 0;
                    foreach (DataRow row in col.Table.Rows)
                    {
                        string s = row[col.ColumnName].ToString();
                        if (!string.IsNullOrEmpty(s))
                        {
                            if (s.Length > maxLength)
                                maxLength = s.Length;
                        }
                    }
                    // A column with no non-empty values would give nvarchar(0), so it falls back
                    // to width 100.
                    if (maxLength == 0)
                        maxLength = 100;
                    // Widths over 4000 use ntext instead.
                    fieldDef = maxLength > 4000 ? string.Format("[{0}] ntext NULL", nameForColumn) : string.Format("[{0}] nvarchar({1}) NULL", nameForColumn, maxLength);
                }
            }
            else if (col.DataType == typeof(short))
            {
                if (_dbType == "ACCESS")
                    fieldDef = string.Format("[{0}] LONG NULL", nameForColumn);
                else
                    fieldDef = string.Format("[{0}] smallint NULL", nameForColumn);
            }
            else if (col.DataType == typeof(int))
            {
                if (_dbType == "ACCESS")
                    fieldDef = string.Format("[{0}] LONG NULL", nameForColumn);
                else
                    fieldDef = string.Format("[{0}] int NULL", nameForColumn);
            }
            else if (col.DataType == typeof(long))
            {
                if (_dbType == "ACCESS")
                    fieldDef = string.Format("[{0}] LONG NULL", nameForColumn);
                else
                    fieldDef = string.Format("[{0}] bigint NULL", nameForColumn);
            }
            else if (col.DataType == typeof(byte))
            {
                if (_dbType == "ACCESS")
                    fieldDef = string.Format("[{0}] LONG NULL", nameForColumn);
                else
                    fieldDef = string.Format("[{0}] tinyint NULL", nameForColumn);
            }
            else if (col.DataType == typeof(double) || col.DataType == typeof(float) || col.DataType == typeof(decimal))
            {
                // numeric(30,5) stores every float, double and decimal with five decimal places.
                if (_dbType == "ACCESS")
                    fieldDef = string.Format("[{0}] Double NULL", nameForColumn);
                else
                    fieldDef = string.Format("[{0}] numeric(30,5) NULL", nameForColumn);
            }
            else if (col.DataType == typeof(DateTime))
            {
                if (_dbType == "ACCESS")
                    fieldDef = string.Format("[{0}] Date NULL", nameForColumn);
                else
                    fieldDef = string.Format("[{0}] datetime NULL", nameForColumn);
            }
            else if (col.DataType == typeof(bool))
            {
                fieldDef = string.Format("[{0}] int NULL", nameForColumn);
            }
            else
                throw new Exception("Unhandled field type " + col.DataType.ToString());
            return fieldDef;
        }

        /// <summary>
        /// All queries go through the SqlCe adapter path, which needs _conn to be the
        /// SqlCeConnection opened by CreateWorkerDB.
        /// </summary>
        private DataTable GetWorkerDataTable(string SQL)
        {
            return GetWorkerDataTable_SQLCEWAY(SQL);
        }
        /// <summary>
        /// Runs SQL over the shared connection and returns every result row in a new DataTable
        /// whose columns take their names and types from the result.
        /// </summary>
        private DataTable GetWorkerDataTable_SQLCEWAY(string SQL)
        {
            DbDataAdapter da = null;
            DbCommand cmd = _conn.CreateCommand();
            cmd.CommandText = SQL;
            DataTable dataTable = new DataTable();
            
            if (_dbType == "SQLCE")
            {
                // The cast works because _conn is a SqlCeConnection, whose CreateCommand returns a
                // SqlCeCommand.
                da = new SqlCeDataAdapter((SqlCeCommand)cmd);
            }
            else if (_dbType == "SQLITE")
            {
            }
            // With AcceptChangesDuringFill set to false, filled rows stay in the Added state.
            // OverwriteChanges together with BeginLoadData/EndLoadData lets the adapter load rows
            // without per-row notifications, and constraints are checked only at the end.
            da.AcceptChangesDuringFill = false;
            da.FillLoadOption = LoadOption.OverwriteChanges;
            dataTable.BeginLoadData();
            da.Fill(dataTable);
            dataTable.EndLoadData();
            // The adapter and command are disposed, but the shared connection stays open for later
            // calls.
            da.Dispose();
            cmd.Dispose();
            return dataTable;
        }
        /// <summary>
        /// Same fill procedure for a worker opened through CreateWorkerDB_OLEDBWAY, where _conn is
        /// an OleDbConnection and the command is therefore an OleDbCommand.
        /// </summary>
        private DataTable GetWorkerDataTable_OLEDBWAY(string SQL)
        {
            DbDataAdapter da=null;
            DbCommand cmd = _conn.CreateCommand();
            cmd.CommandText = SQL;
            DataTable dataTable = new DataTable();
            if (_dbType == "SQLCE")
            {
                da = new OleDbDataAdapter((OleDbCommand)cmd);
            }
            else if (_dbType == "SQLITE")
            {
            }
            da.AcceptChangesDuringFill = false;
            da.FillLoadOption = LoadOption.OverwriteChanges;
            dataTable.BeginLoadData();
            da.Fill(dataTable);
            dataTable.EndLoadData();
            da.Dispose();
            cmd.Dispose();
            return dataTable;
        }

        //make the table using numbered prefixes to the selected fields, to prevent raising errors from SQLCE for duplicate field names
        public void CreateTableFromDataTableUsingTableNumberPrefixedNames_OLEDBWAY(DataTable dataTable, string tableName, List<SQL_Planner.SQL_Patterns.DatabasePatterns.TABLEFIELDSPECIFIER> selectedFields, List<SQL_Planner.SQL_Patterns.DatabasePatterns.TABLESPECIFIER> queryTables)
        {
            List<string> indexCreateStatements = new List<string>();
            DbConnection conn = _conn;
            List<string> columnHeadersNotOriginatingFromDB = new List<string>();

            string sql = "CREATE TABLE [" + tableName + "] (";
            string strFields = "";
            for (int ctr = 0; ctr < selectedFields.Count; ctr++)
            {
                DataColumn col = dataTable.Columns[ctr];
                if (strFields != "")
                    strFields += ",";
                // Field Id of queryTables[1] becomes 1_Id, so Id from two joined tables gives
                // distinct columns 0_Id and 1_Id. MakeRS strips these prefixes again.
                string fieldName = GetTableIndex(selectedFields[ctr].TableName, queryTables) + "_" + selectedFields[ctr].FieldName;
                string fieldDef = GetFieldSQLDefinition(col, fieldName);

                // One single-column index per field, named idx0, idx1, … in field order. They run
                // only after all rows are inserted, so the inserts do not have to maintain them.
                indexCreateStatements.Add(string.Format("CREATE INDEX idx{0} ON [{1}] ([{2}])", indexCreateStatements.Count, tableName, fieldName));

                strFields += fieldDef;
            }
            sql += strFields + ")";

            DbCommand cmdx = conn.CreateCommand();
            cmdx.CommandText = sql;
            cmdx.ExecuteNonQuery();

            // rowsCount is only used for the percentage. An empty table never enters the loop, so
            // there is no division by zero.
            int rowsCount = dataTable.Rows.Count;
            int rowsProgressed = 0;
            if (Interactive)
            {
                ProgressForm.ShowCancel();
            }

            foreach (DataRow row in dataTable.Rows)
            {
                string sql1 = "INSERT INTO [" + tableName + "] VALUES(";
                string vals = "";
                for (int colnum = 0; colnum < dataTable.Columns.Count; colnum++)
                {
                    if (vals != "")
                        vals += ",";
                    if (row[colnum] == DBNull.Value)
                        vals += "NULL";
                    else
                        if (dataTable.Columns[colnum].DataType == typeof(DateTime))
                        {
                            if (_dbType == "ACCESS")
                                vals += "#" + ((DateTime)row[colnum]).ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture) + "#";
                            else
                            {
                                DateTime dt = (DateTime)row[colnum];
                                vals += "'" + dt.ToString("dd/MMM/yyyy HH:mm:ss", CultureInfo.InvariantCulture) + "'";
                            }
                        }
                        else if(dataTable.Columns[colnum].DataType==typeof(bool))
                        {
                            // Booleans are written as 1 or 0 to match the int column
                            // GetFieldSQLDefinition makes for them.
                            if ((bool)row[colnum] == true)
                                vals += "1";
                            else
                                vals += "0";
                        }
                        else
                            if (dataTable.Columns[colnum].DataType == typeof(string))
                            {
                                // Quotes are doubled first so the literal is valid, and the length
                                // test then applies to the escaped text.
                                string s = row[colnum].ToString().Replace("'", "''").Replace("\0", "");
                                // Escaped text over 4000 characters is cut to 4000. The cut may
                                // split a doubled quote and leave one stray quote. To handle that,
                                // complete '' pairs are hidden behind a token, stray single quotes
                                // are dropped, and the pairs are restored and escaped again. For
                                // example, text ending ab'' that is cut to ab' loses the stray
                                // quote and becomes ab.
                                if (s.Length > 4000)
                                {
                                    s = s.Substring(0, 4000);
                                    string token = "<AREALLYDIFFICULTTOKENTOFINDINASTRING>";
                                    s = s.Replace("''", token);
                                    s = s.Replace("'", "");
                                    s = s.Replace(token, "'");
                                    s = s.Replace("'", "''");
                                }
                                vals += "'" + s + "'";
                            }
                            else
                                vals += Convert.ToString(row[colnum], CultureInfo.InvariantCulture);
                }
                sql1 += vals + ")";

                // The command object that ran CREATE TABLE is reused for every INSERT; only its
                // text changes.
                cmdx.CommandText = sql1;
                cmdx.ExecuteNonQuery();
                if (Interactive)
                {
                    // The percentage is taken before rowsProgressed is incremented, so 4 rows
                    // report 0, 25, 50 and 75. Cancelling stops further inserts but keeps those
                    // already made, and the indexes are still built.
                    ProgressForm.ShowProgress((int)((float)rowsProgressed / (float)rowsCount * 100f));
                    if (ProgressForm.Cancelled)
                        break;
                }
                rowsProgressed++;
            }
            // Index creation is best-effort. One try covers the whole loop, so the first failing
            // statement also skips the remaining indexes, and the table stays usable without them.
            try
            {
                foreach (string indexcreatestatement in indexCreateStatements)
                {
                    cmdx.CommandText = indexcreatestatement;
                    cmdx.ExecuteNonQuery();
                }
            }
            catch { }

            // The progress UI is hidden both on normal completion and after a cancel.
            if (Interactive)
            {
                ProgressForm.HideProgress();
                ProgressForm.HideCancel();
            }
        }
        /// <summary>
        /// Public entry point for prefixed-name table copies; it always takes the
        /// prepared-statement SqlCe path.
        /// </summary>
        public void CreateTableFromDataTableUsingTableNumberPrefixedNames(DataTable dataTable, string tableName, List<SQL_Planner.SQL_Patterns.DatabasePatterns.TABLEFIELDSPECIFIER> selectedFields, List<SQL_Planner.SQL_Patterns.DatabasePatterns.TABLESPECIFIER> queryTables)
        {
            CreateTableFromDataTableUsingTableNumberPrefixedNames_SQLCEWAY(dataTable, tableName, selectedFields, queryTables);
            return;
        }
        /// <summary>
        /// Does the same job as the OLE DB variant, but inserts through one prepared, parameterised
        /// INSERT inside a transaction instead of building and parsing a literal statement per row.
        /// CREATE TABLE runs before the transaction begins, so the empty table remains if a later
        /// step throws.
        /// </summary>
        public void CreateTableFromDataTableUsingTableNumberPrefixedNames_SQLCEWAY(DataTable dataTable, string tableName, List<SQL_Planner.SQL_Patterns.DatabasePatterns.TABLEFIELDSPECIFIER> selectedFields, List<SQL_Planner.SQL_Patterns.DatabasePatterns.TABLESPECIFIER> queryTables)
        {
            List<string> indexCreateStatements = new List<string>();
            List<string> columnHeadersNotOriginatingFromDB = new List<string>();

            string sql = "CREATE TABLE [" + tableName + "] (";
            string strFields = "";
            for (int ctr = 0; ctr < selectedFields.Count; ctr++)
            {
                DataColumn col = dataTable.Columns[ctr];
                if (strFields != "")
                    strFields += ",";
                string fieldName = GetTableIndex(selectedFields[ctr].TableName, queryTables) + "_" + selectedFields[ctr].FieldName;
                string fieldDef = GetFieldSQLDefinition(col, fieldName);

                indexCreateStatements.Add(string.Format("CREATE INDEX idx{0} ON [{1}] ([{2}])", indexCreateStatements.Count, tableName, fieldName));

                strFields += fieldDef;
            }
            sql += strFields + ")";

            DbCommand cmdx = _conn.CreateCommand();
            cmdx.CommandText = sql;
            cmdx.ExecuteNonQuery();

            int rowsCount = dataTable.Rows.Count;
            int rowsProgressed = 0;
            if (Interactive)
            {
                ProgressForm.ShowCancel();
            }
            //start of sqlce fast bulk insert code
            //you just have to get the insert code syntax right, then you can push it through a command set with prepare

            DataTable schemaTable = GetWorkerDataTable("select * from [" + tableName + "] where 1 =0");
            // schemaTable comes from a WHERE 1 =0 query that returns no rows and reports the
            // column types as stored in the new table. One ? placeholder is made per column, so
            // three columns give ?,?,?.
            string questionMarks = "";
            foreach (DataColumn col in schemaTable.Columns)
            {
                if (questionMarks != "")
                    questionMarks += ",";
                questionMarks += "?";
            }

            // A ReadCommitted transaction covers all inserts and the index creation, and is
            // committed once at the end. If any insert throws, Commit is never reached.
            DbTransaction trans = _conn.BeginTransaction(IsolationLevel.ReadCommitted);
            cmdx.Transaction = trans;
            cmdx.CommandText = "INSERT INTO [" + tableName + "] VALUES(" + questionMarks + ")";
            // Parameter types follow schemaTable, i.e. the types the database reports for the new
            // columns, not dataTable's own types; a bool column, created as int, gets Int32. Types
            // without their own branch fall back to AnsiString of size 4000.
            foreach (DataColumn col in schemaTable.Columns)
            {
                DbParameter param = cmdx.CreateParameter();
                if (col.DataType == typeof(string))
                {
                    param.DbType = System.Data.DbType.String;
                    // The string parameter size is the longest text in the dataTable column with
                    // the same ordinal, with a floor of 10. A longest value of 37 characters gives
                    // Size 37, and a column of shorter values gives 10.
                    int maxLength = 10;
                    foreach (DataRow row in dataTable.Rows)
                    {
                        int theirMaxLength = row[col.Ordinal].ToString().Length;
                        if (maxLength < theirMaxLength)
                            maxLength = theirMaxLength;
                    }

                    param.Size = maxLength;
                }
                else if (col.DataType == typeof(DateTime))
                {
                    param.DbType = System.Data.DbType.DateTime;
                    param.Size = 20;
                }
                else if (col.DataType == typeof(short))
                {
                    param.DbType = System.Data.DbType.Int16;
                    param.Size = 2;
                }
                else if (col.DataType == typeof(int))
                {
                    param.DbType = System.Data.DbType.Int32;
                    param.Size = 4;
                }
                else if (col.DataType == typeof(long))
                {
                    param.DbType = System.Data.DbType.Int64;
                    param.Size = 8;
                }
                else if (col.DataType == typeof(float))
                {
                    param.DbType = System.Data.DbType.Single;
                }
                else if (col.DataType == typeof(double))
                {
                    param.DbType = System.Data.DbType.Double;
                }
                else if (col.DataType == typeof(decimal))
                {
                    param.DbType = System.Data.DbType.Decimal;
                }
                else
                {
                    param.DbType = System.Data.DbType.AnsiString;
                    param.Size = 4000;
                }

                param.Direction = ParameterDirection.Input;
                cmdx.Parameters.Add(param);
            }
            // Prepare compiles the statement once with these parameter definitions, which is why
            // every type and size is fixed before the first row is bound.
            cmdx.Prepare();

            // Each row only rebinds parameter values by position, so dataTable's column k fills
            // the k-th placeholder.
            foreach (DataRow row in dataTable.Rows)
            {
                for (int colnum = 0; colnum < dataTable.Columns.Count; colnum++)
                {

                    if (row[colnum] == DBNull.Value)
                        cmdx.Parameters[colnum].Value = DBNull.Value;
                    else
                        if (dataTable.Columns[colnum].DataType == typeof(DateTime))
                        {
                            if (_dbType == "ACCESS")
                                cmdx.Parameters[colnum].Value = "#" + row[colnum].ToString() + "#";
                            else
                            {
                                DateTime dt = (DateTime)row[colnum];
                                // Non-Access dates are bound as DateTime values, so no formatting
                                // or culture applies.
                                cmdx.Parameters[colnum].Value = dt;
                            }
                        }
                        else if (dataTable.Columns[colnum].DataType == typeof(bool))
                        {
                            // Booleans bind 1 or 0 for the int column.
                            if ((bool)row[colnum] == true)
                                cmdx.Parameters[colnum].Value = 1;
                            else
                                cmdx.Parameters[colnum].Value = 0;
                        }
                        else
                            if (dataTable.Columns[colnum].DataType == typeof(string))
                            {
                                // Strings are bound without quote escaping, since a parameter
                                // carries the value as data; only NUL characters are removed.
                                string s1 = Convert.ToString(row[colnum]);
                                s1 = s1.Replace("\0", "");
                                cmdx.Parameters[colnum].Value = s1;
                            }
                            else
                        {
                            // Fractional values are unboxed to their exact type before binding.
                            // Any other type, such as an integer, is bound as the stored object.
                            if (dataTable.Columns[colnum].DataType == typeof(float))
                                cmdx.Parameters[colnum].Value = (float)row[colnum];
                            else if (dataTable.Columns[colnum].DataType == typeof(double))
                                cmdx.Parameters[colnum].Value = (double)row[colnum];
                            else if (dataTable.Columns[colnum].DataType == typeof(decimal))
                                cmdx.Parameters[colnum].Value = (decimal)row[colnum];
                            else
                                cmdx.Parameters[colnum].Value = row[colnum];
                        }

                }
                // One execution per row, all under the same transaction.
                cmdx.ExecuteNonQuery();

                if (Interactive)
                {
                    // The same progress rule as the literal path applies: the percentage is taken
                    // before the increment. A cancel leaves the rows inserted so far, and the
                    // commit below keeps them.
                    ProgressForm.ShowProgress((int)((float)rowsProgressed / (float)rowsCount * 100f));
                    if (ProgressForm.Cancelled)
                        break;
                }
                rowsProgressed++;
            }
            // Indexes are created inside the same transaction, before Commit. A failing index
            // statement is swallowed and skips the rest.
            try
            {
                foreach (string indexcreatestatement in indexCreateStatements)
                {
                    cmdx.CommandText = indexcreatestatement;
                    cmdx.ExecuteNonQuery();
                }
            }
            catch { }
            // Commit makes the rows and indexes durable. It also runs after a cancel, keeping the
            // partial copy.
            trans.Commit();

            if (Interactive)
            {
                ProgressForm.HideProgress();
                ProgressForm.HideCancel();
            }
        }
        /// <summary>
        /// Literal-SQL copy of dataTable into tableName under the DataTable's own column names,
        /// over the shared connection. Each row is one INSERT naming its columns in DataTable
        /// order. Indexes are attempted afterwards, as in the other copy methods.
        /// </summary>
        public void CreateTableFromDataTable_OLEDBWAY(DataTable dataTable, string tableName)
        {
            string fields = "";
            string updatefields = "";
            List<string> indexCreateStatements = new List<string>();

            DbConnection conn = _conn;
            DbCommand cmd = conn.CreateCommand();
            string sql = "CREATE TABLE [" + tableName + "] (";
            foreach (DataColumn col in dataTable.Columns)
            {
                if (fields != "")
                    fields += ",";
                if (updatefields != "")
                    updatefields += ",";

                updatefields += col.ColumnName;
                // The type comes from GetFieldSQLDefinition, so an unsupported column type throws
                // before the table exists.
                string fieldDef = GetFieldSQLDefinition(col, col.ColumnName);
                indexCreateStatements.Add(string.Format("CREATE INDEX idx{0} ON [{1}] ([{2}])", indexCreateStatements.Count, tableName, col.ColumnName));

                fields += fieldDef;
            }
            sql += fields + ")";

            cmd.CommandText = sql;
            cmd.ExecuteNonQuery();

            int rowsCount = dataTable.Rows.Count;
            int rowsProgressed = 0;
            if (Interactive)
            {
                ProgressForm.ShowCancel();
            }

            foreach (DataRow row in dataTable.Rows)
            {
                string sqlx = "INSERT INTO [" + tableName + "](" + updatefields + ") VALUES(";
                string vals = "";
                for (int colnum = 0; colnum < dataTable.Columns.Count; colnum++)
                {
                    if (vals != "")
                        vals += ",";
                    // Same literal encoding as the prefixed variant: NULL, a #date# or quoted
                    // invariant date, 1/0 for booleans, strings quoted with doubled quotes and NUL
                    // removed, and invariant formatting for numbers. Strings are not truncated
                    // here.
                    if (row[colnum] == DBNull.Value)
                        vals += "NULL";
                    else
                        if (dataTable.Columns[colnum].DataType == typeof(DateTime))
                        {
                            if (_dbType == "ACCESS")
                                vals += "#" + ((DateTime)row[colnum]).ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture) + "#";
                            else
                            {
                                DateTime dt = (DateTime)row[colnum];
                                vals += "'" + dt.ToString("dd/MMM/yyyy HH:mm:ss", CultureInfo.InvariantCulture) + "'";
                            }
                        }
                        else if (dataTable.Columns[colnum].DataType == typeof(bool))
                        {
                            if ((bool)row[colnum] == true)
                                vals += "1";
                            else
                                vals += "0";
                        }
                        else
                            if (dataTable.Columns[colnum].DataType == typeof(string))
                            {
                                string s1 = Convert.ToString(row[colnum]);
                                s1 = s1.Replace("\0", "");
                                vals += "'" + s1.Replace("'", "''").Replace("\0", "") + "'";
                            }
                            else
                                vals += Convert.ToString(row[colnum], CultureInfo.InvariantCulture);

                }
                sqlx += vals + ")";

                cmd.CommandText = sqlx;
                cmd.ExecuteNonQuery();

                if (Interactive)
                {
                    // Progress follows the same before-increment rule. A cancel keeps the rows
                    // already inserted and still tries the indexes.
                    ProgressForm.ShowProgress((int)((float)rowsProgressed / (float)rowsCount * 100f));
                    if (ProgressForm.Cancelled)
                        break;
                }
                rowsProgressed++;
            }

            // Indexes are best-effort: the first failure ends the loop and is ignored.
            try
            {
                foreach (string indexcreatestatement in indexCreateStatements)
                {
                    cmd.CommandText = indexcreatestatement;
                    cmd.ExecuteNonQuery();
                }
            }
            catch { }
            if (Interactive)
            {
                ProgressForm.HideProgress();
                ProgressForm.HideCancel();
            }
        }
        /// <summary>
        /// Public entry for copying a DataTable under its own column names; it always takes the
        /// prepared SqlCe path.
        /// </summary>
        public void CreateTableFromDataTable(DataTable dataTable, string tableName)
        {
            CreateTableFromDataTable_SQLCEWAY(dataTable, tableName);
        }
        /// <summary>
        /// Creates tableName from dataTable's columns, bulk-inserts every row through one prepared,
        /// parameterised INSERT inside a transaction, and then tries to index each column.
        /// </summary>
        public void CreateTableFromDataTable_SQLCEWAY(DataTable dataTable, string tableName)
        {
            string fields = "";
            string updatefields = "";
            string question_marks="";
            List<string> indexCreateStatements = new List<string>();

            DbCommand cmd = _conn.CreateCommand();
            string sql = "CREATE TABLE [" + tableName + "] (";
            foreach (DataColumn col in dataTable.Columns)
            {
                if (fields != "")
                    fields += ",";
                if (question_marks != "")
                    question_marks += ",";

                // One ? per column, kept in step with the bracketed column list, so columns A and
                // B give ([A],[B]) VALUES(?,?).
                question_marks += "?";
                if (updatefields != "")
                    updatefields += ",";
                updatefields += "[" + col.ColumnName + "]";
                string fieldDef = GetFieldSQLDefinition(col, col.ColumnName);
                indexCreateStatements.Add(string.Format("CREATE INDEX idx{0} ON [{1}] ([{2}])", indexCreateStatements.Count, tableName, col.ColumnName));

                fields += fieldDef;
            }
            sql += fields + ")";

            cmd.CommandText = sql;
            cmd.ExecuteNonQuery();

            int rowsCount = dataTable.Rows.Count;
            int rowsProgressed = 0;
            if (Interactive)
            {
                ProgressForm.ShowCancel();
            }

            DataTable schemaTable = GetWorkerDataTable("select * from [" + tableName + "] where 1 =0");
            
            // schemaTable has just been read from the new empty table, giving the column types the
            // database reports. The transaction then spans every insert and the index creation.
            DbTransaction trans = _conn.BeginTransaction(IsolationLevel.ReadCommitted);
            cmd.Transaction = trans;
            cmd.CommandText = "INSERT INTO [" + tableName + "] (" + updatefields + ") VALUES(" + question_marks + ")";
            // Parameters follow schemaTable order, which equals dataTable column order because the
            // table was created from those columns.
            foreach (DataColumn col in schemaTable.Columns)
            {
                DbParameter param = cmd.CreateParameter();
                if (col.DataType == typeof(string))
                {
                    param.DbType = System.Data.DbType.String;
                    // The string size is the longest value in the dataTable column of the same
                    // name, at least 10.
                    int maxLength = 10;
                    foreach (DataRow row in dataTable.Rows)
                    {
                        int theirMaxLength = row[col.ColumnName].ToString().Length;
                        if (maxLength < theirMaxLength)
                            maxLength = theirMaxLength;
                    }

                    param.Size = maxLength;
                }
                else if (col.DataType == typeof(DateTime))
                {
                    param.DbType = System.Data.DbType.DateTime;
                    param.Size = 20;
                }
                else if (col.DataType == typeof(short))
                {
                    param.DbType = System.Data.DbType.Int16;
                    param.Size = 2;
                }
                else if (col.DataType == typeof(int))
                {
                    param.DbType = System.Data.DbType.Int32;
                    param.Size = 4;
                }
                else if (col.DataType == typeof(long))
                {
                    param.DbType = System.Data.DbType.Int64;
                    param.Size = 8;
                }
                else if (col.DataType == typeof(float))
                {
                    param.DbType = System.Data.DbType.Single;
                }
                else if (col.DataType == typeof(double))
                {
                    param.DbType = System.Data.DbType.Double;
                }
                else if (col.DataType == typeof(decimal))
                {
                    param.DbType = System.Data.DbType.Decimal;
                }
                else
                {
                    // Any other reported type falls back to AnsiString of size 4000.
                    param.DbType = System.Data.DbType.AnsiString;
                    param.Size = 4000;
                }
                
                param.Direction = ParameterDirection.Input;
                cmd.Parameters.Add(param);
            }
            // Prepared once; each row below only assigns new values.
            cmd.Prepare();

            foreach (DataRow row in dataTable.Rows)
            {
                for (int colnum = 0; colnum < dataTable.Columns.Count; colnum++)
                {
                    // Rows are bound by position with the same rules as the prefixed variant:
                    // DBNull as NULL, DateTime as is, booleans as 1/0, strings without NUL
                    // characters, and fractional types unboxed to their exact type.
                    if (row[colnum] == DBNull.Value)
                        cmd.Parameters[colnum].Value = DBNull.Value;
                    else if (dataTable.Columns[colnum].DataType == typeof(DateTime))
                    {
                        if (_dbType == "ACCESS")
                            cmd.Parameters[colnum].Value = "#" + row[colnum].ToString() + "#";
                        else
                        {
                            DateTime dt = (DateTime)row[colnum];
                            cmd.Parameters[colnum].Value = dt;
                        }
                    }
                    else if (dataTable.Columns[colnum].DataType == typeof(bool))
                    {
                        if ((bool)row[colnum] == true)
                            cmd.Parameters[colnum].Value = 1;
                        else
                            cmd.Parameters[colnum].Value = 0;
                    }
                    else if (dataTable.Columns[colnum].DataType == typeof(string))
                    {
                        string s1 = Convert.ToString(row[colnum]);
                        s1 = s1.Replace("\0", "");
                        cmd.Parameters[colnum].Value = s1;
                    }
                    else
                    {
                        if (dataTable.Columns[colnum].DataType == typeof(float))
                            cmd.Parameters[colnum].Value = (float)row[colnum];
                        else if (dataTable.Columns[colnum].DataType == typeof(double))
                            cmd.Parameters[colnum].Value = (double)row[colnum];
                        else if (dataTable.Columns[colnum].DataType == typeof(decimal))
                            cmd.Parameters[colnum].Value = (decimal)row[colnum];
                        else
                            cmd.Parameters[colnum].Value = row[colnum];
                    }

                }
                cmd.ExecuteNonQuery();

                if (Interactive)
                {
                    // The percentage is taken before the increment. Cancelling stops inserting,
                    // but the rows inserted so far are committed below.
                    ProgressForm.ShowProgress((int)((float)rowsProgressed / (float)rowsCount * 100f));
                    if (ProgressForm.Cancelled)
                        break;
                }
                rowsProgressed++;
            }

            // Index statements run inside the transaction; the first failure is swallowed and ends
            // index creation.
            try
            {
                foreach (string indexcreatestatement in indexCreateStatements)
                {
                    cmd.CommandText = indexcreatestatement;
                    cmd.ExecuteNonQuery();
                }
            }
            catch { }
            // A single commit at the end makes the whole copy visible at once.
            trans.Commit();

            if (Interactive)
            {
                ProgressForm.HideProgress();
                ProgressForm.HideCancel();
            }
        }

        /// <summary>
        /// Runs a query over the worker connection and returns all rows in a new DataTable, which
        /// the caller owns.
        /// </summary>
        public DataTable ExecuteQuery(string SQL)
        {
            return GetWorkerDataTable(SQL);
        }

        /// <summary>
        /// Runs a statement over the shared connection outside any transaction, so it takes effect
        /// at once; the affected-row count is discarded.
        /// </summary>
        public void ExecuteNonQuery(string SQL)
        {
            DbCommand cmd = _conn.CreateCommand();
            cmd.CommandText = SQL;
            cmd.ExecuteNonQuery();
        }

        /// <summary>
        /// Sets a public property by name through reflection, first converting val to the
        /// property's type with Convert.ChangeType, so the string "5" becomes 5 for an int
        /// property. Returns false instead of throwing when the property does not exist or when
        /// conversion or assignment fails.
        /// </summary>
        private bool SetProperty(object obj, string propertyName, object val)
        {
            try
            {
                Type t = obj.GetType();
                PropertyInfo propInfo = t.GetProperty(propertyName);
                if (propInfo == null)
                    return false;

                val = Convert.ChangeType(val, propInfo.PropertyType);
                propInfo.SetValue(obj, val, null);
                return true;
            }
            catch
            {
                return false;
            } 
        }

        /// <summary>
        /// Turns the result of SQL into a disconnected ADODB Recordset, returned as object. The
        /// order matters. The rows are first read into a DataTable, then every worker table is
        /// emptied, and only then is SQL run through ADODB, so that recordset supplies column
        /// definitions without rows. After this call the worker tables hold no data.
        /// </summary>
        public object ExecuteADODBQuery(string SQL)
        {
            DataTable dt = ExecuteQuery(SQL);

            string[] tables = null;
            // For SQLCE the table list comes from information_schema, with views excluded. Other
            // types take the names from FENVELIN.CData.GetSchema_Tables on the connection string.
            if (_dbType == "SQLCE")
            {
                string strGetTables="select table_name from information_schema.tables where TABLE_TYPE <> 'VIEW'";
                DataTable dtTables = ExecuteQuery(strGetTables);
                List<string> lstTableNames=new List<string>();
                foreach(DataRow dr in dtTables.Rows)
                {
                    lstTableNames.Add(dr[0].ToString());
                }
                tables=lstTableNames.ToArray();
            }
            else
            {
                FENVELIN.CData cdata = new FENVELIN.CData(_workerADODBConnStr);
                tables = cdata.GetSchema_Tables();
            }
            foreach (string table in tables)
            {
                // Blank entries are skipped. Each remaining table is emptied with DELETE, which
                // keeps its structure.
                if(!string.IsNullOrEmpty(table))
                    ExecuteNonQuery("DELETE from [" + table + "]");
            }

            // The ADODB connection is created and driven through reflection calls on the interop
            // type, opened with _workerADODBConnStr.
            Type t = typeof(ADODB.Connection);
            object conn = Activator.CreateInstance(t);
            object[] args1 = new object[] {_workerADODBConnStr};
            t.InvokeMember("ConnectionString", BindingFlags.SetProperty, null, conn, args1);
            t.InvokeMember("Open", BindingFlags.InvokeMethod, null, conn, null);

            Type t2 = typeof(ADODB.Recordset);
            object rs = Activator.CreateInstance(t2);
            // The source recordset is opened with a server-side cursor location (2), a static
            // cursor (3), a read-only lock (1) and an unspecified command type (-1). With the
            // tables empty it supplies field metadata only.
            t2.InvokeMember("CursorLocation", BindingFlags.SetProperty, null, rs, new object[] { 2 });
            object[] args2 = new object[] { SQL, conn, 3, 1, -1 };
            t2.InvokeMember("Open", BindingFlags.InvokeMethod, null, rs, args2);

            // MakeRS copies the field definitions with numeric table prefixes removed, and
            // OpenAndFillRS loads the DataTable rows captured before the DELETE.
            ADODB.Recordset rsx = MakeRS((Recordset)rs);
            OpenAndFillRS(rsx, dt);

            // The ADODB connection is closed before returning. The new recordset was built
            // client-side and never bound to that connection.
            dt.Dispose();
            t.InvokeMember("Close", BindingFlags.InvokeMethod, null, conn, null);
            return rsx;
        }

        /// <summary>
        /// Opens the field-only recordset built by MakeRS as an empty client-side static recordset
        /// and appends one record per DataTable row. Values match by position: the k-th recordset
        /// field receives dt's k-th column. This relies on MakeRS keeping the source field order
        /// and on dt coming from the same SQL.
        /// </summary>
        private void OpenAndFillRS(ADODB.Recordset rsDest, DataTable dt)
        {
            rsDest.CursorLocation = ADODB.CursorLocationEnum.adUseClient;
            ADODB.Connection conn = (ADODB.Connection)Convert.ChangeType(null, typeof(ADODB.Connection));

            rsDest.CacheSize = 50000;
            // Opening with Type.Missing as both source and connection creates a standalone
            // recordset from the appended fields. Optimistic locking allows AddNew and Update to
            // write to it.
            rsDest.Open(Type.Missing, Type.Missing, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockOptimistic, 0);

            // Field names are read once and reused for every Update call.
            int colCount = rsDest.Fields.Count;
            object[] fieldNames = new object[rsDest.Fields.Count];
            object[] fieldVals = new object[rsDest.Fields.Count];
            int cols = 0;
            foreach (ADODB.Field field in rsDest.Fields)
            {
                fieldNames[cols] = field.Name;
                cols++;
            }

            foreach (DataRow row in dt.Rows)
            {
                for (int colnum = 0; colnum < dt.Columns.Count; colnum++)
                {
                    // DBNull is passed as null. Other values are unboxed to their exact .NET type
                    // before being handed to ADO.
                    if (row[colnum] == DBNull.Value) 
                        fieldVals[colnum] = null;
                    else 
                        if (dt.Columns[colnum].DataType == typeof(DateTime))
                        fieldVals[colnum] = (DateTime)row[colnum];
                    else if (dt.Columns[colnum].DataType == typeof(decimal))
                        fieldVals[colnum] = (decimal)row[colnum];
                    else if (dt.Columns[colnum].DataType == typeof(double))
                        fieldVals[colnum] = (double)row[colnum];
                    else if (dt.Columns[colnum].DataType == typeof(float))
                        fieldVals[colnum] = (float)row[colnum];
                    else if (dt.Columns[colnum].DataType == typeof(long))
                        fieldVals[colnum] = (long)row[colnum];
                    else if (dt.Columns[colnum].DataType == typeof(int))
                        fieldVals[colnum] = (int)row[colnum];
                    else if (dt.Columns[colnum].DataType == typeof(short))
                        fieldVals[colnum] = (short)row[colnum];
                    else if (dt.Columns[colnum].DataType == typeof(string))
                        fieldVals[colnum] = (string)row[colnum];
                    else
                        fieldVals[colnum] = row[colnum];
                }
                // AddNew starts a record, and Update with the name and value arrays fills and
                // saves every field in one call.
                rsDest.AddNew(Type.Missing, Type.Missing);
                rsDest.Update(fieldNames, fieldVals);
            }
        }

        /// <summary>
        /// Builds an unopened Recordset with one field per field of rsSource, in the same order and
        /// with the same type, defined size, nullable flag, precision and scale. Names made by the
        /// prefixed copy methods lose their N_ prefix, so 2_Amount becomes Amount, and clashes are
        /// resolved by appending digits.
        /// </summary>
        private ADODB.Recordset MakeRS(ADODB.Recordset rsSource)
        {
            ADODB.Recordset rs = null;
            rs = new ADODB.Recordset();
            foreach (ADODB.Field f in rsSource.Fields)
            {
                string fieldName = f.Name;

                bool newFieldMade = false;
                // Tries the prefixes 0_ to 99_. Whole prefixes are compared, so 10_Name matches
                // only at 10_, never at 1_. The loop stops once the prefix is longer than the
                // name.
                for (int i = 0; i < 100; i++)
                {
                    string prefix = i.ToString() + "_";
                    if (prefix.Length > fieldName.Length)
                        break;
                    if (prefix == fieldName.Substring(0, prefix.Length))
                    {
                        fieldName = fieldName.Substring(prefix.Length);
                        try
                        {
                            // Only bit 32 of the source attributes, the same bit as
                            // adFldIsNullable, is carried over when appending.
                            rs.Fields.Append(fieldName, f.Type, f.DefinedSize, (ADODB.FieldAttributeEnum)(f.Attributes & 32), null);
                            newFieldMade = true;
                            break;
                        }
                        catch
                        {
                            // Append throws when the stripped name is already present; for
                            // example, 0_Id and 1_Id both strip to Id. The second one then becomes
                            // Id0, or Id1 if Id0 also exists, trying up to Id99.
                            for (int q = 0; q < 100; q++)
                            {
                                try
                                {
                                    string fn = fieldName + q.ToString();
                                    rs.Fields.Append(fn, f.Type, f.DefinedSize, (ADODB.FieldAttributeEnum)(f.Attributes & 32), null);
                                    newFieldMade = true;
                                    fieldName = fn;
                                    break;
                                }
                                catch { }
                            }
                            // Once a prefix has matched, no other prefix is tried, whether or not
                            // a field was appended.
                            break;
                        }
                    }
                }

                // Fallback for names without a numeric prefix, or when all 100 suffixed names were
                // taken. Each failure appends the counter to the current name, so the attempts
                // grow as Id, Id0, Id01, Id012, for up to 5000 tries.
                if (!newFieldMade)
                {
                    for (int s = 0; s < 5000; s++)
                    {
                        try
                        {
                            rs.Fields.Append(fieldName, f.Type, f.DefinedSize, (ADODB.FieldAttributeEnum)(f.Attributes & 32), null);
                            break;
                        }
                        catch
                        {
                            fieldName = fieldName + s.ToString();
                        }
                    }
                }

                // Precision and scale are set after Append, on the field found by its final name.
                rs.Fields[fieldName].Precision = f.Precision;
                rs.Fields[fieldName].NumericScale = f.NumericScale;
                int bitmask = (int)ADODB.FieldAttributeEnum.adFldIsNullable;
                // If the source field lacks the nullable flag, the copy's attributes are set to
                // the source attributes masked by that flag, which is 0 in this case. Nullable
                // fields keep the attributes given at Append.
                if ((f.Attributes & bitmask) != bitmask)
                {
                    rs.Fields[fieldName].Attributes = f.Attributes & (int)ADODB.FieldAttributeEnum.adFldIsNullable;
                }
            }
            return rs;
        }
    }
}
