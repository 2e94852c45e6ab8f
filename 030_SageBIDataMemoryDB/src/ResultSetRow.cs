/*
 * One result row, set through the internal interface and read through the public one. The array
 * passed to SetValues is stored as given, and Values returns that same array.
 */
namespace Sage.BI.Data.MemoryDB
{
    internal class ResultSetRow : IResultSetRow, IResultSetRowInternals
    {
        private object[] _values;

        #region IResultSetRow Members

        public object[] Values
        {
            get { return _values; }
        }

        #endregion

        #region IResultSetRowInternals Members

        public void SetValues(object[] values)
        {
            _values = values;
        }

        #endregion
    }
}
