/*
 * Starts a WHERE clause. Each method records the target of the first condition on the shared
 * select: an ONLYIF flag, a column with an optional table, or a table whose rows are to be
 * filtered. It then returns the stage that continues that condition.
 */
namespace Sage.BI.Data.MemoryDB
{
    internal class WHERE : IWHERE
    {
        private ISELECTInternals _select;

        internal WHERE(ISELECTInternals select)
        {
            _select = select;
        }

        /// <summary>
        /// Passes the bool straight to SetTakeANDFlag; the column or table is chosen on the
        /// returned stage.
        /// </summary>
        public ICONDITIONONLYIF ONLYIF(bool onlyIF)
        {
            _select.SetTakeANDFlag(onlyIF);

            return new CONDITIONONLYIF(_select);
        }

        public ICONDITIONCOLUMN COLUMN(string columnName)
        {
            _select.AddFilterColumn(columnName);

            ICONDITIONCOLUMN result = new MemoryDB.CONDITIONCOLUMN(_select);

            return result;
        }

        public ICONDITIONTABLECOLUMN COLUMN(string tableName, string columnName)
        {
            _select.AddFilterColumn(tableName, columnName);

            return new CONDITIONTABLECOLUMN(_select);
        }


        /// <summary>
        /// Records the table whose rows are to be filtered; the returned stage takes the rest of
        /// the condition.
        /// </summary>
        public ICONDITIONTABLEROWNUMBERS TABLEROWNUMBERS(string tableName)
        {
            _select.AddTableForWhichToFilterOutRows(tableName);

            return new CONDITIONTABLEROWNUMBERS(_select);
        }
    }
}
