/*
 * Stage after the right-hand column of a join condition. The chain can add another join, continue
 * with AND, open WHERE, or execute. The join methods record the table name on the shared select
 * first, and every path hands on the same select object.
 */
namespace Sage.BI.Data.MemoryDB
{
    internal class JOINCONDITIONCOLUMNRHS : IJOINCONDITIONCOLUMNRHS
    {
        private ISELECTInternals _select;

        internal JOINCONDITIONCOLUMNRHS(ISELECTInternals select)
        {
            _select = select;
        }

        #region IJOINCONDITIONCOLUMNRHS Members

        public IINNERJOIN INNERJOIN(string tableName)
        {
            _select.AddINNERJOINTableName(tableName);

            return new MemoryDB.INNERJOIN(_select);
        }

        public ILEFTJOIN LEFTJOIN(string tableName)
        {
            _select.AddLEFTJOINTableName(tableName);

            return new LEFTJOIN(_select);
        }

        public IJOINCONDIONAND AND
        {
            get
            {
                return new MemoryDB.JOINCONDITIONAND(_select);
            }
        }

        public IWHERE WHERE
        {
            get
            {
                return new WHERE(_select);
            }
        }

        /// <summary>
        /// Runs the query with every join recorded so far.
        /// </summary>
        public IResultSet Execute()
        {
            return _select.Execute();
        }

        #endregion
    }
}
