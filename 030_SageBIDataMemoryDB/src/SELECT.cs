/*
 * Collects a query through a chain of calls and runs it against the tables of an in-memory
 * Database. The public members and the Add/Set methods fill parallel arrays and lists: selected
 * columns with their table, alias, literal, string template and aggregate; the FROM table and the
 * joined tables in query order; ON column pairs tagged with a join number; WHERE columns with
 * their value sets; GROUP BY columns; and per-table row-number lists. Execute reads that state in
 * place. Queries with a join or GROUP BY go to ExecuteJOINMultipleWithGROUPBY, which builds joined
 * rows as parallel row-number lists and then groups or projects them. All other queries read the
 * FROM table directly, either as plain rows or as one SUM. Paired Add methods are matched only by
 * position, so each must be called in step with its partner.
 */
namespace Sage.BI.Data.MemoryDB
{
    using System;
    using System.Collections.Generic;
    using System.Linq;
    using System.Text;

    /// <summary>
    /// One instance holds one query. Columns, tables, filters and groups are appended as calls
    /// arrive, and Execute reads them in place. The resolve steps on the join path also write
    /// resolved table names back into these arrays.
    /// </summary>
    internal class SELECT : ISELECT, ISELECTInternals
    {
        /// <summary>
        /// NONE takes a column value as it is. SUM adds a column up as doubles over a group, or
        /// over the filtered FROM table when it is the only selected column.
        /// </summary>
        internal enum AggregateTypes
        {
            NONE,
            SUM
        }

        /// <summary>
        /// Inner starts at 1. Each joined table stores one entry in _TableJoinTypes, and Left is
        /// the only type that yields a -1 row when the join finds no match.
        /// </summary>
        private enum JoinTypes
        {
            Inner = 1,
            Left
        }

        /// <summary>
        /// Source of every table read in this class, looked up by name.
        /// </summary>
        private Database _dw;
        private bool _DISTINCT;
        /// <summary>
        /// -1 means no limit. The value only limits output when it is greater than zero, so TOP(0)
        /// or a negative N returns all rows.
        /// </summary>
        private int _TOPN = -1;
        /// <summary>
        /// These four arrays gain one slot per ON condition: the LHS pair from AddJOINColumnLHS and
        /// the RHS pair from AddJOINColumnRHS. Slot c of each array describes the same condition,
        /// so the two methods must be called in pairs.
        /// </summary>
        private string[] _selectJOINLHScolumnTableNames;
        private string[] _selectJOINLHScolumnNames;
        /// <summary>
        /// Entry c is the join number of ON condition c. It is the count of joined tables at the
        /// moment the LHS was added, so conditions given after the first join table get 1 and those
        /// after the second get 2, matching queryTableIndex in the join loop.
        /// </summary>
        private List<int> _JOINNumbers = new List<int>();
        private string[] _selectJOINRHScolumnTableNames;
        private string[] _selectJOINRHScolumnNames;
        private List<string> _INNERJOINTableNames = new List<string>();
        /// <summary>
        /// Any entry here sends Execute to the join path.
        /// </summary>
        private List<string> _JOINTableNames = new List<string>();
        /// <summary>
        /// One entry per joined table, in call order. Entry i-1 belongs to _queryTableNames[i],
        /// because index 0 of the query tables is the FROM table.
        /// </summary>
        private List<JoinTypes> _TableJoinTypes = new List<JoinTypes>();
        /// <summary>
        /// Parallel per-column arrays: index c across table names, names, aliases, literals,
        /// templates and aggregates describes output column c. A table name of "" means the table
        /// is found later from the query tables.
        /// </summary>
        private string[] _selectcolumnTableNames;
        private string[] _selectcolumnNames;
        private string[] _selectcolumnAliases;
        private object[] _selectcolumnLiterals; // If this is set selectcolumnNames for this index will be null
        /// <summary>
        /// A template holds placeholders in the form built by GetStringTemplateItem. They are
        /// filled from the joined row when the column name is null.
        /// </summary>
        private string[] _selectcolumnStringTemplates;
        private bool _takeANDFlag = true;
        /// <summary>
        /// Filter table names, column names and value arrays are matched by position, and entry j
        /// of each list forms one WHERE condition.
        /// </summary>
        private List<string> _filterColumnTableNames = new List<string>();
        private List<string> _filterColumnNames = new List<string>();
        private List<object[]> _filterColumnValues = new List<object[]>();
        /// <summary>
        /// GROUP BY table names and column names, matched by position.
        /// </summary>
        private List<string> _GROUPBYcolumnTableNames = new List<string>();
        private List<string> _GROUPBYcolumnNames = new List<string>();
        /// <summary>
        /// Upper-cased table names and their row-number arrays, matched by position; each table
        /// appears at most once.
        /// </summary>
        private List<string> _TablesForWhichToFilterByRowNumbers = new List<string>();
        private List<int[]> _RowsForTablesForWhichToFilterByRowNumbers = new List<int[]>();

        private AggregateTypes[] _selectcolumnAggregates;

        /// <summary>
        /// All query tables in order: the FROM table first, then each joined table as it was added.
        /// The join loop depends on this order.
        /// </summary>
        private string[] _queryTableNames;

        /// <summary>
        /// Set only when a SUM is the first selected column. The single-table path runs as a SUM
        /// only when this is set and exactly one column is selected.
        /// </summary>
        private string _SUMcolumnName;

        /// <summary>
        /// Read only by the single-table paths; the join path uses _queryTableNames[0] instead.
        /// </summary>
        private string _FROMTableName;

        internal SELECT(Database dw)
        {
            this._dw = dw;
        }

        /// <summary>
        /// Reading this property turns DISTINCT on as a side effect and returns the same builder,
        /// so it can be chained.
        /// </summary>
        public ISELECT DISTINCT
        {
            get
            {
                this._DISTINCT = true;
                return this;
            }
        }

        public ISELECT TOP(int N)
        {
            this._TOPN = N;
            return this;
        }

        /// <summary>
        /// The table name is left empty and is resolved against the query tables only on the join
        /// path. AddColumnTableName and AddColumn grow separate arrays, so both must run for every
        /// column to keep the indexes aligned.
        /// </summary>
        public ISELECTCOLUMN COLUMN(string columnName)
        {
            this.AddColumnTableName("");
            this.AddColumn(columnName, AggregateTypes.NONE);
            this.AddColumnAlias(columnName);
            return new SELECTCOLUMN(this);
        }

        public ISELECTTABLECOLUMN COLUMN(string tableName, string columnName)
        {
            this.AddColumnTableName(tableName);
            this.AddColumn(columnName, AggregateTypes.NONE);
            this.AddColumnAlias(columnName);
            return new SELECTTABLECOLUMN(this);
        }

        /// <summary>
        /// A null array adds no columns but still returns a builder.
        /// </summary>
        public ISELECTCOLUMNS COLUMNS(params string[] columnNames)
        {
            if (columnNames != null)
            {
                foreach (var columnName in columnNames)
                {
                    this.COLUMN(columnName);
                }
            }
            return new SELECTCOLUMNS(this);
        }

        /// <summary>
        /// The Length check runs after AddColumn, so it equals 1 only when this SUM is the first
        /// selected column. A SUM added after another column leaves _SUMcolumnName unset. Without
        /// GROUP BY or a join, the single-table path then returns that column's raw values.
        /// </summary>
        public ISELECTSUMCOLUMN SUM(string columnName)
        {
            this.AddColumnTableName("");
            this.AddColumn(columnName, AggregateTypes.SUM);
            this.AddColumnAlias("SUM(" + columnName + ")");
            if (this._selectcolumnNames.Length == 1)
            {
                this._SUMcolumnName = columnName;
            }
            return new SELECTSUMCOLUMN(this);
        }

        /// <summary>
        /// Only the column name is kept in _SUMcolumnName; the table name goes to the table-name
        /// array and into the alias.
        /// </summary>
        public ISELECTSUMCOLUMN SUM(string tableName, string columnName)
        {
            this.AddColumnTableName(tableName);
            this.AddColumn(columnName, AggregateTypes.SUM);
            this.AddColumnAlias("SUM(" + tableName + "." + columnName + ")");
            if (this._selectcolumnNames.Length == 1)
            {
                this._SUMcolumnName = columnName;
            }
            return new SELECTSUMCOLUMN(this);
        }

        /// <summary>
        /// Stamps the condition with the current join count, so call it after adding the join table
        /// the condition belongs to. Example: SetFROMTableName(A), AddINNERJOINTableName(B), then
        /// AddJOINColumnLHS(A, x) and AddJOINColumnRHS(B, y) record condition 0 with join number 1.
        /// </summary>
        public void AddJOINColumnLHS(string tableName, string columnName)
        {
            this._JOINNumbers.Add(this._TableJoinTypes.Count);
            if (this._selectJOINLHScolumnTableNames == null)
            {
                this._selectJOINLHScolumnTableNames = new[] { tableName };
            }
            else
            {
                System.Array.Resize(ref this._selectJOINLHScolumnTableNames, this._selectJOINLHScolumnTableNames.Length + 1);
                this._selectJOINLHScolumnTableNames[this._selectJOINLHScolumnTableNames.Length - 1] = tableName;
            }
            if (this._selectJOINLHScolumnNames == null)
            {
                this._selectJOINLHScolumnNames = new[] { columnName };
            }
            else
            {
                System.Array.Resize(ref this._selectJOINLHScolumnNames, this._selectJOINLHScolumnNames.Length + 1);
                this._selectJOINLHScolumnNames[this._selectJOINLHScolumnNames.Length - 1] = columnName;
            }
        }

        /// <summary>
        /// Has no join number of its own; it takes the number of the LHS added at the same
        /// position.
        /// </summary>
        public void AddJOINColumnRHS(string tableName, string columnName)
        {
            if (this._selectJOINRHScolumnTableNames == null)
            {
                this._selectJOINRHScolumnTableNames = new[] { tableName };
            }
            else
            {
                System.Array.Resize(ref this._selectJOINRHScolumnTableNames, this._selectJOINRHScolumnTableNames.Length + 1);
                this._selectJOINRHScolumnTableNames[this._selectJOINRHScolumnTableNames.Length - 1] = tableName;
            }
            if (this._selectJOINRHScolumnNames == null)
            {
                this._selectJOINRHScolumnNames = new[] { columnName };
            }
            else
            {
                System.Array.Resize(ref this._selectJOINRHScolumnNames, this._selectJOINRHScolumnNames.Length + 1);
                this._selectJOINRHScolumnNames[this._selectJOINRHScolumnNames.Length - 1] = columnName;
            }
        }

        public void AddColumnTableName(string tableName)
        {
            if (this._selectcolumnTableNames == null)
            {
                this._selectcolumnTableNames = new[] { tableName };
            }
            else
            {
                System.Array.Resize(ref this._selectcolumnTableNames, this._selectcolumnTableNames.Length + 1);
                this._selectcolumnTableNames[this._selectcolumnTableNames.Length - 1] = tableName;
            }
        }

        /// <summary>
        /// The first call creates all five arrays with one slot each, and later calls grow each
        /// array by one. The alias starts as the column name, and the literal and template slots
        /// start null. The setters below then overwrite only the newest slot.
        /// </summary>
        public void AddColumn(string columnName, AggregateTypes aggregateType)
        {
            if (this._selectcolumnNames == null)
            {
                this._selectcolumnNames = new[] { columnName };
                this._selectcolumnAliases = new[] { columnName };
                this._selectcolumnLiterals = new object[1];
                this._selectcolumnStringTemplates = new string[1];
                this._selectcolumnAggregates = new[] { aggregateType };                
            }
            else
            {
                System.Array.Resize(ref this._selectcolumnNames, this._selectcolumnNames.Length + 1);
                this._selectcolumnNames[this._selectcolumnNames.Length - 1] = columnName;
                System.Array.Resize(ref this._selectcolumnAggregates, this._selectcolumnAggregates.Length + 1);
                this._selectcolumnAggregates[this._selectcolumnAggregates.Length - 1] = aggregateType;
                System.Array.Resize(ref this._selectcolumnAliases, this._selectcolumnAliases.Length + 1);
                this._selectcolumnAliases[this._selectcolumnAliases.Length - 1] = columnName;
                System.Array.Resize(ref this._selectcolumnLiterals, this._selectcolumnLiterals.Length + 1);
                this._selectcolumnLiterals[this._selectcolumnLiterals.Length - 1] = null;
                System.Array.Resize(ref this._selectcolumnStringTemplates, this._selectcolumnStringTemplates.Length + 1);
                this._selectcolumnStringTemplates[this._selectcolumnStringTemplates.Length - 1] = null;
            }
        }

        /// <summary>
        /// Overwrites the alias of the most recently added column. Calling it before any AddColumn
        /// fails on the null array.
        /// </summary>
        public void AddColumnAlias(string aliasName)
        {
            this._selectcolumnAliases[this._selectcolumnAliases.Length - 1] = aliasName;
        }

        /// <summary>
        /// Writes into the newest column slot, like AddColumnAlias. The join projection reads it
        /// only when that column's name is null.
        /// </summary>
        public void AddSelectLiteralValue(object value)
        {
            this._selectcolumnLiterals[this._selectcolumnLiterals.Length - 1] = value;
        }

        /// <summary>
        /// Also writes into the newest column slot. A literal in the same slot takes precedence
        /// over the template during projection.
        /// </summary>
        public void AddSelectStringTemplate(string template)
        {
            this._selectcolumnStringTemplates[this._selectcolumnStringTemplates.Length - 1] = template;
        }

        private void AddQueryTable(string tableName)
        {
            if (this._queryTableNames == null)
            {
                this._queryTableNames = new[] { tableName };
            }
            else
            {
                System.Array.Resize(ref this._queryTableNames, this._queryTableNames.Length + 1);
                this._queryTableNames[this._queryTableNames.Length - 1] = tableName;
            }
        }

        /// <summary>
        /// Must be called before any join table, because the FROM table has to sit at index 0 of
        /// _queryTableNames.
        /// </summary>
        public void SetFROMTableName(string tableName)
        {
            this._FROMTableName = tableName;
            AddQueryTable(tableName);
        }

        /// <summary>
        /// Also records the join type, so _TableJoinTypes keeps one entry for each table after the
        /// FROM table.
        /// </summary>
        public void AddINNERJOINTableName(string tableName)
        {
            this._INNERJOINTableNames.Add(tableName);
            this._JOINTableNames.Add(tableName);
            this._TableJoinTypes.Add(JoinTypes.Inner);
            AddQueryTable(tableName);
        }

        public void AddLEFTJOINTableName(string tableName)
        {
            this._JOINTableNames.Add(tableName);
            this._TableJoinTypes.Add(JoinTypes.Left);
            AddQueryTable(tableName);
        }

        // When you set a flag to false, all subsequent WHERE filter calls are ignored
        public void SetTakeANDFlag(bool flag)
        {
            this._takeANDFlag = flag;
        }

        /// <summary>
        /// Column and values are stored in separate lists, so AddFilterColumnValues must follow
        /// with the matching value array to keep index j aligned. The single-table path applies
        /// every filter to the FROM table whatever table name is stored here.
        /// </summary>
        public void AddFilterColumn(string tableName, string columnName)
        {
            if (!this._takeANDFlag)
            {
                return;
            }
            this._filterColumnTableNames.Add(tableName);
            this._filterColumnNames.Add(columnName);
        }

        public void AddFilterColumn(string columnName)
        {
            if (!this._takeANDFlag)
            {
                return;
            }
            this._filterColumnTableNames.Add("");
            this._filterColumnNames.Add(columnName);
        }

        public void AddFilterColumnValues(object[] columnValues)
        {
            if (!this._takeANDFlag)
            {
                return;
            }
            this._filterColumnValues.Add(columnValues);
        }

        /// <summary>
        /// Matched by position with AddGROUPBYColumn. An empty or null table name is resolved from
        /// the query tables when the join path runs.
        /// </summary>
        public void AddGROUPBYColumnTableName(string tableName)
        {
            this._GROUPBYcolumnTableNames.Add(tableName);
        }

        public void AddGROUPBYColumn(string columnName)
        {
            this._GROUPBYcolumnNames.Add(columnName);
        }

        /// <summary>
        /// Names are compared upper-cased, so A and a count as the same table, and a second call
        /// for the same table throws.
        /// </summary>
        public void AddTableForWhichToFilterOutRows(string tableName)
        {
            if (!this._takeANDFlag)
            {
                return;
            }
            var uppertablename = tableName.ToUpper();
            if (this._TablesForWhichToFilterByRowNumbers.Contains(uppertablename))
            {
                throw new Exception("TABLEROWNUMBERS filter may only be used once per table");
            }
            this._TablesForWhichToFilterByRowNumbers.Add(uppertablename);
        }

        /// <summary>
        /// Paired by position with the preceding AddTableForWhichToFilterOutRows. Both methods
        /// return early when the flag is off, so the pairing survives.
        /// </summary>
        public void AddRowsForTableForWhichToFilterOutRows(int[] rowNumbers)
        {
            if (!this._takeANDFlag)
            {
                return;
            }
            this._RowsForTablesForWhichToFilterByRowNumbers.Add(rowNumbers);
        }

        /// <summary>
        /// Builds the DISTINCT key of a row from each value's ToString text, joined by ^^^. A fixed
        /// marker stands for null, so a null does not match an empty string. Values with the same
        /// text count as one, e.g. the number 1 and the string "1".
        /// </summary>
        private string GetRowValuesAsString(object[] values)
        {
            var builder = new StringBuilder();
            string s = "";
            for (int c = 0; c < values.Length; c++)
            {
                if (c > 0)
                {
                    builder.Append("^^^");
                }
                if (values[c] == null)
                {
                    builder.Append("<#F!+NULL+!F#>");
                }
                else
                {
                    builder.Append(values[c].ToString());
                }
            }
            s = builder.ToString();
            return s;
        }

        /// <summary>
        /// For each select column with an empty table name, takes the first query table, in query
        /// order, that has a column of that name ignoring case. If no table has it, the name stays
        /// empty. Example: with query tables [Orders, Customers] that both have Id, COLUMN("id")
        /// resolves to Orders.
        /// </summary>
        private void ResolveTableNames()
        {
            for (int c = 0; c < this._selectcolumnTableNames.Length; c++)
            {
                if (this._selectcolumnTableNames[c] == "")
                {
                    var foundTable = false;
                    foreach (var queryTable in this._queryTableNames)
                    {                        
                        foreach (var tableColumn in this._dw.GetTable(queryTable).ColumnNames)
                        {
                            if (tableColumn.ToUpper() == this._selectcolumnNames[c].ToUpper())
                            {
                                this._selectcolumnTableNames[c] = queryTable;
                                foundTable = true;
                                break;
                            }
                        }
                        if (foundTable)
                        {
                            break;
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Same search as ResolveTableNames, applied to WHERE columns; here a null table name also
        /// counts as unresolved.
        /// </summary>
        private void ResolveWHEREColumnTableNames()
        {
            for (var c = 0; c < this._filterColumnTableNames.Count; c++)
            {
                if (string.IsNullOrEmpty(this._filterColumnTableNames[c]))
                {
                    var foundTable = false;
                    foreach (var queryTable in this._queryTableNames)
                    {
                        foreach (var tableColumn in this._dw.GetTable(queryTable).ColumnNames)
                        {
                            if (tableColumn.ToUpper() == this._filterColumnNames[c].ToUpper())
                            {
                                this._filterColumnTableNames[c] = queryTable;
                                foundTable = true;
                                break;
                            }
                        }
                        if (foundTable)
                        {
                            break;
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Same search for GROUP BY columns. The resolved names feed both the sanity check and the
        /// grouping, which compare table names exactly.
        /// </summary>
        private void ResolveGROUPBYColumnTableNames()
        {
            for (var c = 0; c < this._GROUPBYcolumnTableNames.Count; c++)
            {
                if (string.IsNullOrEmpty(this._GROUPBYcolumnTableNames[c]))
                {
                    var foundTable = false;
                    foreach (var queryTable in this._queryTableNames)
                    {
                        foreach (var tableColumn in this._dw.GetTable(queryTable).ColumnNames)
                        {
                            if (tableColumn.ToUpper() == this._GROUPBYcolumnNames[c].ToUpper())
                            {
                                this._GROUPBYcolumnTableNames[c] = queryTable;
                                foundTable = true;
                                break;
                            }
                        }
                        if (foundTable)
                        {
                            break;
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Returns this table's columns in the ON conditions with the given join number. It takes
        /// the LHS column when the table is on the left and otherwise the RHS column.
        /// </summary>
        private List<string> GetTableColumnNamesInvolvedInJoinNumber(string tableName, int joinnumber)
        {
            var columnNames = new List<string>();
            for (var c = 0; c < this._JOINNumbers.Count; c++)
            {
                if (this._JOINNumbers[c] == joinnumber)
                {
                    if (this._selectJOINLHScolumnTableNames[c] == tableName)
                    {
                        columnNames.Add(this._selectJOINLHScolumnNames[c]);
                    }
                    else if (this._selectJOINRHScolumnTableNames[c] == tableName)
                    {
                        columnNames.Add(this._selectJOINRHScolumnNames[c]);
                    }
                }                
            }
            return columnNames;
        }

        /// <summary>
        /// Returns two lists paired by position: this table's own columns in the conditions of the
        /// join number, and for each one the table and column on the other side. Example: join 1
        /// with A.x = B.y and A.z = B.w, called for B, gives [y, w] and [(A, x), (A, z)]. The first
        /// list selects an index on B; the second says where to read key values from rows already
        /// joined.
        /// </summary>
        private KeyValuePair<List<string>, List<KeyValuePair<string, string>>> GetTableColumnNamesInvolvedInJoinNumberPLUSTableAndColumnsOOHS(string tableName, int joinnumber)
        {
            var columnNames = new List<string>();
            var tableNamesColumnNamesToLookForOOHS = new List<KeyValuePair<string, string>>();
            for (var c = 0; c < this._JOINNumbers.Count; c++)
            {
                if (this._JOINNumbers[c] == joinnumber)
                {
                    if (this._selectJOINLHScolumnTableNames[c] == tableName)
                    {
                        columnNames.Add(this._selectJOINLHScolumnNames[c]);
                        tableNamesColumnNamesToLookForOOHS.Add(new KeyValuePair<string, string>(this._selectJOINRHScolumnTableNames[c], this._selectJOINRHScolumnNames[c]));
                    }
                    else if (this._selectJOINRHScolumnTableNames[c] == tableName)
                    {
                        columnNames.Add(this._selectJOINRHScolumnNames[c]);
                        tableNamesColumnNamesToLookForOOHS.Add(new KeyValuePair<string, string>(this._selectJOINLHScolumnTableNames[c], this._selectJOINLHScolumnNames[c]));
                    }
                }
            }
            return new KeyValuePair<List<string>, List<KeyValuePair<string, string>>>(columnNames, tableNamesColumnNamesToLookForOOHS);
        }

        /// <summary>
        /// Runs every query that has at least one JOIN or a GROUP BY. For each query
        /// table it keeps a list of row numbers, and all these lists stay the same length, so
        /// position i across every table's list is one joined row. A row number of -1 means that a
        /// LEFT JOIN found no match for that table in that row.
        /// </summary>
        private IResultSet ExecuteJOINMultipleWithGROUPBY()
        {
            IResultSetInternals resulset = new ResultSet();

            // -1 never equals a row count, so no limit applies unless TOP was given a positive N.
            // TOP and DISTINCT apply only to the row projection at the end, not to grouped
            // results.
            var topN = -1;
            var distinctRowStringLookUp = new Dictionary<string, int>();
            string joinedRow = "";
            if (this._TOPN > 0)
            {
                topN = this._TOPN;
            }

            // Table names are resolved first because the sanity check, the filter split and the
            // grouping all compare table names.
            this.ResolveTableNames();
            this.ResolveWHEREColumnTableNames();
            this.ResolveGROUPBYColumnTableNames();
            
            //// Add Sanity checks for aggregation to match SQL behaviour
            if (this._GROUPBYcolumnNames.Count > 0)
            {
                // Each select column is compared with every GROUP BY entry by table and column,
                // case-sensitively. A plain column outside GROUP BY and a SUM over a GROUP BY
                // column are both errors. They are collected into one message, with a line break
                // between the two parts. Example: selecting Region and Amount grouped by Region
                // throws, naming Amount.
                var tableColumnsThatMustBeSummed = new List<string>();
                var tableColumnsThatMustsummed = new List<string>();
                for (var i = 0; i < this._selectcolumnNames.Length; i++)
                {
                    var flag = false;
                    for (var j = 0; j < this._GROUPBYcolumnNames.Count; j++)
                    {
                        if (this._selectcolumnTableNames[i] == this._GROUPBYcolumnTableNames[j] && this._selectcolumnNames[i] == this._GROUPBYcolumnNames[j])
                        {
                            flag = true;
                        }
                    }
                    if (!flag && this._selectcolumnAggregates[i] == AggregateTypes.NONE)
                    {
                        tableColumnsThatMustBeSummed.Add(this._selectcolumnNames[i]);
                    }
                    else if (flag && this._selectcolumnAggregates[i] == AggregateTypes.SUM)
                    {
                        tableColumnsThatMustsummed.Add(this._selectcolumnNames[i]);
                    }
                }
                var exceptionString = "";
                if (tableColumnsThatMustBeSummed.Count > 0)
                {
                    exceptionString = "Columns " + string.Join(",", tableColumnsThatMustBeSummed.ToArray()) + " have to be aggregated as they do not appear in GROUP BY clause.";
                }
                if (tableColumnsThatMustsummed.Count > 0)
                {
                    exceptionString += (string.IsNullOrEmpty(exceptionString) ? "" : "\r\n") + "Columns " + string.Join(",", tableColumnsThatMustsummed.ToArray()) + " cant be aggregated as they appear in GROUP BY clause.";
                }
                if (!string.IsNullOrEmpty(exceptionString))
                {
                    throw new Exception(exceptionString);
                }                
            }

            //// Step 1: Extract matching/filtered rows from base tables
            var queryTableFilterColumnsAndValues = new Dictionary<string, KeyValuePair<List<string>, List<object[]>>>();
            // tableRowsOfInterest keeps each table's surviving row numbers as a list.
            // tableRowsOfInterestMap holds the same numbers as dictionary keys for constant-time
            // membership checks in the join loop.
            var tableRowsOfInterest = new Dictionary<string, List<int>>();
            var tableRowsOfInterestMap = new Dictionary<string, Dictionary<int, int>>();
            // Splits the WHERE conditions by the table they resolved to, comparing names while
            // ignoring case. Each query table name must be unique here, because Dictionary.Add
            // throws on a repeat.
            foreach (var queryTable in this._queryTableNames)
            {
                var filterColumnNames = new List<string>();
                var filterColumnValues = new List<object[]>();
                for (var j = 0; j < this._filterColumnTableNames.Count; j++)
                {
                    if (this._filterColumnTableNames[j].ToUpper() == queryTable.ToUpper())
                    {
                        filterColumnNames.Add(this._filterColumnNames[j]);
                        filterColumnValues.Add(this._filterColumnValues[j]);
                    }                    
                }
                queryTableFilterColumnsAndValues.Add(queryTable, new KeyValuePair<List<string>,List<object[]>>(filterColumnNames, filterColumnValues));
            }

            // Filters every query table on its own before any join, and also passes along the
            // row-number array from GetAdditionalRowsToFilterForTable.
            foreach (var queryTable in this._queryTableNames)
            {
                var rowstofilter = this.GetAdditionalRowsToFilterForTable(queryTable);
                var tab = this._dw.GetTable(queryTable);
                var qty =  queryTableFilterColumnsAndValues[queryTable];
                var rowNumbers = tab.FilterAndGetRowNumbersList(qty.Key.ToArray(), qty.Value.ToArray(), rowstofilter);
                var lookup = new Dictionary<int, int>();
                foreach (var ro in rowNumbers)
                {
                    lookup.Add(ro, ro);
                }
                tableRowsOfInterest.Add(queryTable, rowNumbers);
                // We use new dictionary (with the same keys as tableRowsOfInterest) to check if a lhs of join is a matching rows - If not in that case we dont join
                tableRowsOfInterestMap.Add(queryTable, lookup);
            }
            
            //// Step 2: Loop thru the query tables and join      
            var quickTreeLookUp = new Dictionary<string, List<int>>();            
            // The joined result starts as the FROM table's filtered rows, one joined row per FROM
            // row. After each join step indexResult holds the newest table's list of row numbers.
            var indexResult = tableRowsOfInterest[this._queryTableNames[0]]; 
            var quickIndexResult = new Dictionary<string, List<int>>();
            quickIndexResult.Add(this._queryTableNames[0], tableRowsOfInterest[this._queryTableNames[0]]);

            // joinNumber tracks queryTableIndex, so the table at index i uses the ON conditions
            // stamped with join number i.
            var joinNumber = 1;
            for (var queryTableIndex = 1; queryTableIndex < this._queryTableNames.Length; queryTableIndex++)
            {
                // Index 0 of the query tables is the FROM table, so the join types are offset by
                // one.
                var currentTableJoinType = this._TableJoinTypes[queryTableIndex - 1]; 
                List<int> qres = null;
                indexResult = new List<int>();
                
                // Calculate list of columnnames in join clause, RHS tables and their respective columnnames and always make sure the index is created in the right order                
                var currentColumnData = this.GetTableColumnNamesInvolvedInJoinNumberPLUSTableAndColumnsOOHS(this._queryTableNames[queryTableIndex], joinNumber);
                var currentColumnNames = currentColumnData.Key;
                var currentOutOfLoopTableAndColumns = currentColumnData.Value;
                // The returned ints are positions in currentColumnNames, ordered by column
                // cardinality. Both lists are reordered by them, so the key values gathered below
                // keep the same order as the index's columns.
                int[] finalIndex = ((ITableInternals)this._dw.GetTable(this._queryTableNames[queryTableIndex])).GetColumnArrayIndexesOrderedByColumnCardinality(currentColumnNames.ToArray());
                var reOrderedColumnNames = new List<string>();
                var reOrderedOOHInfo = new List<KeyValuePair<string, string>>();
                for (var K = 0; K < finalIndex.Length; K++)
                {
                    var y = finalIndex[K];
                    reOrderedColumnNames.Add(currentColumnNames[y]);
                    reOrderedOOHInfo.Add(currentOutOfLoopTableAndColumns[y]);
                }

                // The index covers this table's join columns in the reordered order, and Find
                // later receives key values in that same order.
                var index = ((ITableInternals)this._dw.GetTable(this._queryTableNames[queryTableIndex])).GetIndex(reOrderedColumnNames.ToArray());
                var currentTableColumnAndSource = reOrderedOOHInfo; // Store as this would not change in next loop below
                // A fresh set of row-number lists is built for this step. Lists for all earlier
                // tables start empty so that each kept match can append to them.
                quickTreeLookUp = new Dictionary<string, List<int>>();

                // Add all query table names nad blank results for efficiency
                for (var F = 0; F < queryTableIndex; F++)
                {
                    quickTreeLookUp.Add(this._queryTableNames[F], new List<int>());
                }

                var currentTableMatchedRowsMap = tableRowsOfInterestMap[this._queryTableNames[queryTableIndex]];
                // Walks every joined row built so far. All lists in quickIndexResult have the same
                // length, so the FROM table's list gives the count.
                for (var K = 0; K < quickIndexResult[this._queryTableNames[0]].Count; K++)
                {
                    var  lookupcolumnvalues = new List<string>();
                    // Reads each key value from the other side of its ON condition in joined row
                    // K. That table must already be in quickIndexResult, so an ON condition may
                    // only reference tables placed earlier in the query. Values are compared as
                    // text.
                    foreach (var q in currentTableColumnAndSource)
                    {
                        // A -1 source row, left by an unmatched earlier LEFT JOIN, or a null value
                        // empties the key list, so Find never receives a partial key.
                        if (quickIndexResult[q.Key][K] == -1)
                        {
                            lookupcolumnvalues.Clear();
                            break;
                        }
                        var val = ((ITableInternals)this._dw.GetTable(q.Key)).GetColumnValueAt(q.Value, quickIndexResult[q.Key][K]);
                        if (val == null)
                        {
                            lookupcolumnvalues.Clear();
                            break;
                        }
                        lookupcolumnvalues.Add(val.ToString());
                        
                    }

                    // Find returns the row numbers of this table whose join columns match the key.
                    qres = index.Find(lookupcolumnvalues);
                    
                    // For a LEFT JOIN with no match, the joined row is kept with -1 for this
                    // table. If Find returns matches but the WHERE filter removed all of them, no
                    // -1 is added and the row is dropped.
                    if (qres.Count == 0 && currentTableJoinType == JoinTypes.Left)
                    {
                        qres.Add(-1);
                    }

                    if (qres.Count > 0)
                    {
                        foreach (var q in qres)
                        {
                            // We need to do this filter manually to check against the matched rows from query tables
                            if (q == -1 || currentTableMatchedRowsMap.ContainsKey(q))
                            {
                                // Each kept match copies joined row K from every earlier table and
                                // appends the match, so a row with three matches becomes three
                                // rows. Example: FROM rows [0, 1], where row 0 matches [5, 7] and
                                // row 1 matches nothing. INNER gives FROM [0, 0] and this table
                                // [5, 7]; LEFT gives FROM [0, 0, 1] and [5, 7, -1].
                                foreach (var w in quickIndexResult.Keys)
                                {
                                    quickTreeLookUp[w].Add(quickIndexResult[w][K]);
                                }
                                indexResult.Add(q);
                            }
                        }
                    }
                }
                // The new table's list is added last, and this set replaces quickIndexResult so
                // the next join sees every table joined so far.
                quickTreeLookUp.Add(this._queryTableNames[queryTableIndex], indexResult);
                quickIndexResult = quickTreeLookUp;
                joinNumber++;
            }

            //// Step 2.5: If GROUP BY is defined
            if (this._GROUPBYcolumnNames.Count > 0)
            {                
                // Without joins, grouping runs directly over the FROM table's filtered rows,
                // because indexResult is still that list.
                var groupComboValues = new List<object>();
                var groupRowLookup = new Dictionary<string, KeyValuePair<List<object>, List<int>>>();
                // Groups joined rows by the text of their GROUP BY values. A -1 row for a table
                // gives null for that table's columns.
                for (var i = 0; i < indexResult.Count; i++)
                {
                    groupComboValues.Clear();
                    for (var k = 0; k < this._GROUPBYcolumnNames.Count; k++)
                    {
                        if (quickIndexResult[this._GROUPBYcolumnTableNames[k]][i] == -1)
                        {
                            groupComboValues.Add(null);
                        }
                        else
                        {
                            groupComboValues.Add(((ITableInternals)this._dw.GetTable(this._GROUPBYcolumnTableNames[k])).GetColumnValueAt(this._GROUPBYcolumnNames[k], quickIndexResult[this._GROUPBYcolumnTableNames[k]][i]));
                        }
                    }
                    // The key is built like the DISTINCT key, but a null or empty value adds no
                    // text, and ^^^ is added only once the key is non-empty. Example: values ("x",
                    // null) give "x^^^", and (null, "x") gives "x".
                    var r = "";
                    foreach (var t in groupComboValues)
                    {
                        if (!string.IsNullOrEmpty(r))
                        {
                            r += "^^^";
                        }
                        if (t == null)
                        {
                            r = r == null ? "" : r;
                        }
                        else
                        {
                            r += t.ToString();
                        }
                    }
                    KeyValuePair<List<object>, List<int>> lkkp;
                    if (!groupRowLookup.TryGetValue(r, out lkkp))
                    {
                        lkkp = new KeyValuePair<List<object>, List<int>>(groupComboValues, new List<int>());
                        groupRowLookup.Add(r, lkkp);
                    }
                    // Each group keeps the positions of its joined rows in order of appearance.
                    lkkp.Value.Add(i);
                }                

                var aggregator = new List<object>();
                // Emits one result row per distinct group key.
                foreach (var group in groupRowLookup.Keys)
                {
                    aggregator.Clear();
                    /// Do aggregations
                    for (var i = 0; i < this._selectcolumnNames.Length; i++)
                    {
                        // A plain column takes its value from the group's first joined row. The
                        // sanity check has already ensured it is a GROUP BY column, so every row
                        // in the group shares its text.
                        if (this._selectcolumnAggregates[i] == AggregateTypes.NONE)
                        {
                            var groupfirstrownumber = groupRowLookup[group].Value[0];
                            if (quickIndexResult[this._selectcolumnTableNames[i]][groupfirstrownumber] == -1)
                            {
                                aggregator.Add(null);
                            }
                            else
                            {
                                aggregator.Add(((ITableInternals)this._dw.GetTable(this._selectcolumnTableNames[i])).GetColumnValueAt(this._selectcolumnNames[i], quickIndexResult[this._selectcolumnTableNames[i]][groupfirstrownumber]));
                            }
                        }
                        else if (this._selectcolumnAggregates[i] == AggregateTypes.SUM)
                        {
                            var aggtotal = 0.0;
                            object aggcolvalue = 0;
                            foreach (var rw in groupRowLookup[group].Value)
                            {
                                if (quickIndexResult[this._selectcolumnTableNames[i]][rw] == -1)
                                {
                                    aggcolvalue = 0;
                                }
                                else
                                {
                                    aggcolvalue = ((ITableInternals)this._dw.GetTable(this._selectcolumnTableNames[i])).GetColumnValueAt(this._selectcolumnNames[i], quickIndexResult[this._selectcolumnTableNames[i]][rw]);
                                    if (aggcolvalue == null)
                                    {
                                        aggcolvalue = 0;
                                    }
                                }
                                aggtotal += Convert.ToDouble(aggcolvalue);
                            }
                            aggregator.Add(aggtotal);
                        }                        
                    }
                    resulset.AddRow(aggregator.ToArray());
                }
                
                // The result columns are named by the aliases, in select order.
                resulset.SetColumns(this._selectcolumnAliases);
                return (IResultSet)resulset;
            }
                        

            // Only the (table, column) pairs that appear in some template are read for each row.
            var stringTemplateTables = this.GetTableAndColumnPairsUsedForStringTemplates();
            var rowArray = new List<object>();
            for (var i = 0; i < indexResult.Count; i++)
            {
                rowArray.Clear();
                for (var j = 0; j < this._selectcolumnNames.Length; j++)
                {
                    // A null column name marks a literal or template column. A literal wins over a
                    // template when both are set, and a column with neither gives null.
                    if (this._selectcolumnNames[j] == null)
                    {                        
                        if (this._selectcolumnLiterals[j] != null)
                        {
                            rowArray.Add(this._selectcolumnLiterals[j]);
                        }
                        else if (this._selectcolumnStringTemplates[j] != null)
                        {
                            var template = this._selectcolumnStringTemplates[j];                            
                            // Each placeholder is replaced with the value's text, or with empty
                            // text for null. A table whose row is -1 is skipped, so its
                            // placeholders stay in the output unchanged.
                            foreach (var x in stringTemplateTables)
                            {
                                var r = quickIndexResult[x.Key][i];
                                if (r != -1)
                                {
                                    var val = ((ITableInternals)this._dw.GetTable(x.Key)).GetColumnValueAt(x.Value, r);
                                    var res = "";
                                    if (val != null)
                                    {
                                        res = val.ToString();
                                    }
                                    template = template.Replace(this.GetStringTemplateItem(x.Key, x.Value), res);
                                }
                            }
                            rowArray.Add(template);
                        }
                        else
                        {
                            rowArray.Add(null);
                        }
                    }
                    else if (quickIndexResult[this._selectcolumnTableNames[j]][i] == -1)
                    {
                        rowArray.Add(null);
                    }
                    else
                    {
                        rowArray.Add(((ITableInternals)this._dw.GetTable(this._selectcolumnTableNames[j])).GetColumnValueAt(this._selectcolumnNames[j], quickIndexResult[this._selectcolumnTableNames[j]][i]));
                    }
                }
                // Duplicates are dropped before counting toward TOP, so TOP N counts distinct
                // rows.
                if (this._DISTINCT)
                {
                    joinedRow = this.GetRowValuesAsString(rowArray.ToArray());
                    if (distinctRowStringLookUp.ContainsKey(joinedRow))
                    {
                        continue;
                    }
                    distinctRowStringLookUp.Add(joinedRow, i);
                }
                resulset.AddRow(rowArray.ToArray());
                if (((IResultSet)resulset).Rows.Count == topN)
                {
                    break;
                }
            }            
            
            resulset.SetColumns(this._selectcolumnAliases);
            return (IResultSet)resulset;
        }

        /// <summary>
        /// Placeholder for a table and column inside a select string template, e.g. {Orders,Amount}
        /// for table Orders and column Amount.
        /// </summary>
        private string GetStringTemplateItem(string table, string column)
        {
            return "{" + table + "," + column + "}";
        }

        /// <summary>
        /// Collects every (table, column) pair of the query tables whose placeholder occurs in any
        /// template, ignoring case, and keeps each pair once under a table|column key. The later
        /// Replace is case-sensitive, so a placeholder is filled only when written with the names
        /// exactly as the query and the table hold them.
        /// </summary>
        private List<KeyValuePair<string, string>> GetTableAndColumnPairsUsedForStringTemplates()
        {
            var tableandcolumns = new List<KeyValuePair<string, string>>();
            var tabcollookup = new Dictionary<string, KeyValuePair<string, string>>();
            foreach(var m in this._queryTableNames)
            {
                var g = this._dw.GetTable(m);
                foreach (var prp in g.ColumnNames)
                {
                    tableandcolumns.Add(new KeyValuePair<string, string>(m, prp));
                }
            }
            foreach (var k in this._selectcolumnStringTemplates)
            {
                if (k != null)
                {
                    var k1 = k.ToUpper();
                    foreach (var m in tableandcolumns)
                    {
                        if (k1.Contains(this.GetStringTemplateItem(m.Key, m.Value).ToUpper()))
                        {
                            var key = m.Key + "|" + m.Value;
                            if (!tabcollookup.ContainsKey(key))
                            {
                                tabcollookup.Add(key, m);
                            }
                        }
                    }
                }
            }
            return tabcollookup.Values.ToList();
        }
       

        /// <summary>
        /// Join and GROUP BY queries use the join path. Otherwise there is a single-table SUM path, taken only
        /// when the query is exactly one column and that column is a SUM, and a plain row path for
        /// everything else.
        /// </summary>
        public IResultSet Execute()
        {            
            // Any join table or GROUP BY column sends the whole query through the join path,
            // including a GROUP BY on a single table.
            if (this._JOINTableNames.Count > 0 || this._GROUPBYcolumnNames.Count > 0)
            {
                var res = this.ExecuteJOINMultipleWithGROUPBY();
                return res;
            }

            IResultSetInternals resulset = new ResultSet();
            
            var distinctRowStringLookUp = new Dictionary<string, int>();
            string joinedRow = "";

            // This branch covers every query except a lone SUM column. A set _SUMcolumnName with
            // exactly one selected column is the only way into the SUM branch below.
            if (this._selectcolumnNames == null || this._selectcolumnNames.Length != 1 || this._SUMcolumnName == null)
            {
                // Reads only the FROM table. It passes every filter and the select column names
                // without their table names, and gets back one value list per selected column,
                // indexed as result[column][row].
                var rowstofilter = this.GetAdditionalRowsToFilterForTable(this._FROMTableName);
                var result = this._dw.GetTable(this._FROMTableName).FilterAndGetColumnsValueList(this._filterColumnNames.ToArray(), this._filterColumnValues.ToArray(), this._selectcolumnNames, rowstofilter);
                // The row count comes from the first column's list. rowcount becomes the TOP limit
                // when TOP is positive, and the loop stops once that many rows, counted after
                // DISTINCT, are in the result.
                var rowcount = result[0].Count;
                if (this._TOPN > 0)
                {
                    rowcount = this._TOPN;
                }
                for (var i = 0; i < result[0].Count; i++)
                {
                    var rowArray = new List<object>();
                    for (var j = 0; j < result.Count; j++)
                    {                        
                        rowArray.Add(result[j][i]);
                    }
                    if (this._DISTINCT)
                    {
                        joinedRow = this.GetRowValuesAsString(rowArray.ToArray());
                        if (distinctRowStringLookUp.ContainsKey(joinedRow))
                        {
                            continue;
                        }
                        distinctRowStringLookUp.Add(joinedRow, i);
                    }
                    resulset.AddRow(rowArray.ToArray());
                    if (((IResultSet)resulset).Rows.Count == rowcount)
                    {
                        break;
                    }
                }
            }
            else if (this._SUMcolumnName != null)
            {
                var rowstofilter = this.GetAdditionalRowsToFilterForTable(this._FROMTableName);

                // To make logic above simple we prime the filter index beforehand so that it becomes protected
                var tab = this._dw.GetTable(this._FROMTableName);
                // GetIndexIfExists may return null. Protected is set only on an index that already
                // exists for the filter columns, and it is reset once SUM returns.
                IndexTree filter = null;
                if (tab != null)
                {
                    filter = ((ITableInternals)tab).GetIndexIfExists(this._filterColumnNames.ToArray());
                    if (filter != null)
                    {
                        filter.Protected = true;
                    }
                }
                var val = tab.SUM(this._SUMcolumnName, this._filterColumnNames.ToArray(), this._filterColumnValues.ToArray(), rowstofilter);
                if (filter != null)
                {
                    filter.Protected = false;
                }                
                // The single result row holds the value returned by the table's SUM.
                resulset.AddRow(new object[] { val });
            }

            // Both single-table branches name their columns by the aliases, so a lone SUM column
            // is titled SUM(column).
            resulset.SetColumns(this._selectcolumnAliases);
            return (IResultSet)resulset;
        }

        /// <summary>
        /// Returns the row-number array registered for the table, found by its upper-cased name. It
        /// returns null when no array was registered or the name is empty. The arrays are passed to
        /// the table's filter and SUM methods.
        /// </summary>
        private int[] GetAdditionalRowsToFilterForTable(string tableName)
        {
            int[] rowstofilter = null;
            if (string.IsNullOrEmpty(tableName))
            {
                return null;
            }
            var tablename = tableName.ToUpper();
            if (this._TablesForWhichToFilterByRowNumbers.Contains(tablename))
            {
                rowstofilter = this._RowsForTablesForWhichToFilterByRowNumbers[this._TablesForWhichToFilterByRowNumbers.IndexOf(tablename)];
            }
            return rowstofilter;
        }
    }
    
}
