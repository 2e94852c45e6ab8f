/*
 * Opens a GROUP BY clause: each COLUMN call records a table name and then a column name on the
 * shared select, and returns the stage that accepts more grouping columns.
 */
namespace Sage.BI.Data.MemoryDB
{
    internal class GROUPBY : IGROUPBY
    {
        private ISELECTInternals _select;

        internal GROUPBY(ISELECTInternals select)
        {
            _select = select;
        }

        #region IGROUPBY Members

        public IGROUPBYCOLUMN COLUMN(string columnName)
        {
            // An empty table name marks an unqualified column, which keeps a table entry recorded
            // for every grouping column.
            _select.AddGROUPBYColumnTableName("");
            _select.AddGROUPBYColumn(columnName);

            IGROUPBYCOLUMN result = new MemoryDB.GROUPBYCOLUMN(_select);

            return result;
        }

        public IGROUPBYCOLUMN COLUMN(string tableName, string columnName)
        {
            _select.AddGROUPBYColumnTableName(tableName);
            _select.AddGROUPBYColumn(columnName);

            IGROUPBYCOLUMN result = new MemoryDB.GROUPBYCOLUMN(_select);

            return result;
        }

        #endregion
    }
}
