/*
 * Stage reached after ONLYIF in an AND branch. It offers the same three condition starts as the
 * AND stage, but not a second ONLYIF. Each method records its target on the shared select before
 * handing that select to the next stage.
 */
namespace Sage.BI.Data.MemoryDB
{
    internal class CONDITIONANDONLYIF : ICONDITIONANDONLYIF
    {
        private ISELECTInternals _select;

        internal CONDITIONANDONLYIF(ISELECTInternals select)
        {
            _select = select;
        }

        /// <summary>
        /// Unqualified column; the table-qualified overload below passes both names to
        /// AddFilterColumn.
        /// </summary>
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

        public ICONDITIONTABLEROWNUMBERS TABLEROWNUMBERS(string tableName)
        {
            _select.AddTableForWhichToFilterOutRows(tableName);

            return new CONDITIONTABLEROWNUMBERS(_select);
        }
    }
}
