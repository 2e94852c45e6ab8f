/*
 * Stage after ON: COLUMN records the left-hand table and column of a join condition on the shared
 * select, then moves to the stage that takes the other side.
 */
namespace Sage.BI.Data.MemoryDB
{
    internal class JOINON : IJOINON
    {
        private ISELECTInternals _select;

        internal JOINON(ISELECTInternals select)
        {
            _select = select;
        }

        #region IJOINON Members

        public IJOINCONDITIONCOLUMNLHS COLUMN(string tableName, string columnName)
        {
            _select.AddJOINColumnLHS(tableName, columnName);

            return new JOINCONDITIONCOLUMNLHS(_select);
        }

        #endregion
    }
}
