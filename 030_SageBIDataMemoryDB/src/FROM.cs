/*
 * Stage after the FROM table. INNERJOIN and LEFTJOIN record the joined table on the shared select
 * and move to their join stage. WHERE and GROUPBY open those clauses over the same select, and
 * Execute runs the query built so far.
 */
namespace Sage.BI.Data.MemoryDB
{
    internal class FROM : IFROM
    {
        private ISELECTInternals _select;

        internal FROM(ISELECTInternals select)
        {
            _select = select;
        }

        #region IFROM Members

        /// <summary>
        /// The table name is stored before the ON stage asks for the join columns.
        /// </summary>
        public IINNERJOIN INNERJOIN(string tableName)
        {
            _select.AddINNERJOINTableName(tableName);

            return new MemoryDB.INNERJOIN(_select);
        }

        public ILEFTJOIN LEFTJOIN(string tableName)
        {
            _select.AddLEFTJOINTableName(tableName);

            return new MemoryDB.LEFTJOIN(_select);
        }

        public IWHERE WHERE
        {
            get
            {
                IWHERE result = new MemoryDB.WHERE(_select);

                return result;
            }
        }

        public IGROUPBY GROUPBY
        {
            get
            {
                return new MemoryDB.GROUPBY(_select);
            }
        }

        /// <summary>
        /// Delegates to the shared select, so the result reflects every clause recorded along the
        /// chain.
        /// </summary>
        public IResultSet Execute()
        {
            return _select.Execute();
        }

        #endregion
    }
}
