/*
 * Follows a grouping column. It lets the chain add more grouping columns, each recorded as a table
 * name then a column name like the first, or run the query through Execute on the shared select.
 */
namespace Sage.BI.Data.MemoryDB
{
    internal class GROUPBYCOLUMN : IGROUPBYCOLUMN
    {
        private ISELECTInternals _select;

        internal GROUPBYCOLUMN(ISELECTInternals select)
        {
            _select = select;
        }

        #region IGROUPBYCOLUMN Members

        public IGROUPBYCOLUMN COLUMN(string columnName)
        {
            // An empty string stands for no table, matching the unqualified overload of GROUPBY.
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

        /// <summary>
        /// Runs the query with every grouping column recorded so far.
        /// </summary>
        public IResultSet Execute()
        {
            return _select.Execute();
        }

        #endregion
    }
}
