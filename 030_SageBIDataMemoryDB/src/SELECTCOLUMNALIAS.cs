/*
 * Stage after AS in the fluent SELECT chain. It offers the same column-adding steps as the column
 * stage except AS itself, and each step records a table name then a column name and aggregate type
 * on the shared select. FROM closes the column list by setting the source table.
 */
namespace Sage.BI.Data.MemoryDB
{
    internal class SELECTCOLUMNALIAS : ISELECTCOLUMNALIAS
    {
        private ISELECTInternals _select;

        internal SELECTCOLUMNALIAS(ISELECTInternals select)
        {
            _select = select;
        }

        public ISELECTCOLUMN COLUMN(string columnName)
        {
            // An empty table name marks an unqualified column.
            _select.AddColumnTableName("");
            _select.AddColumn(columnName, SELECT.AggregateTypes.NONE);

            ISELECTCOLUMN result = new MemoryDB.SELECTCOLUMN(_select);
            return result;
        }

        public ISELECTTABLECOLUMN COLUMN(string tableName, string columnName)
        {
            _select.AddColumnTableName(tableName);
            _select.AddColumn(columnName, SELECT.AggregateTypes.NONE);

            return new SELECTTABLECOLUMN(_select);
        }

        public ISELECTSUMCOLUMN SUM(string columnName)
        {
            _select.AddColumnTableName("");
            _select.AddColumn(columnName, SELECT.AggregateTypes.SUM);
            // Each sum receives a generated alias of the form "SUM(column)", for example
            // "SUM(Qty)".
            _select.AddColumnAlias("SUM(" + columnName + ")");

            return new SELECTSUMCOLUMN(_select);
        }

        public ISELECTSUMCOLUMN SUM(string tableName, string columnName)
        {
            _select.AddColumnTableName(tableName);
            _select.AddColumn(columnName, SELECT.AggregateTypes.SUM);
            // With a table the alias is qualified, for example "SUM(Orders.Qty)".
            _select.AddColumnAlias("SUM(" + tableName + "." + columnName + ")");

            return new SELECTSUMCOLUMN(_select);
        }

        public ISELECTLITERALVALUE VALUE(object value)
        {
            // A null table and column record a placeholder entry, and the literal goes through
            // AddSelectLiteralValue.
            _select.AddColumnTableName(null);
            _select.AddColumn(null, SELECT.AggregateTypes.NONE);

            _select.AddSelectLiteralValue(value);

            return new SELECTLITERALVALUE(_select);
        }

        public ISELECTSTRINGTEMPLATE STRINGTEMPLATE(string template)
        {
            // Same placeholder pattern, with the template stored through AddSelectStringTemplate.
            _select.AddColumnTableName(null);
            _select.AddColumn(null, SELECT.AggregateTypes.NONE);

            _select.AddSelectStringTemplate(template);

            return new SELECTSTRINGTEMPLATE(_select);
        }

        /// <summary>
        /// Sets the source table; no further select columns can be added after this step.
        /// </summary>
        public IFROM FROM(string tableName)
        {
            _select.SetFROMTableName(tableName);

            IFROM result = new MemoryDB.FROM(_select);

            return result;
        }
    }
}
