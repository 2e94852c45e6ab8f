/*
 * Holds a query result as column names plus a list of rows. It is filled through the internal
 * interface (SetColumns, AddRow) and read through the public one.
 */
using System.Collections.Generic;

namespace Sage.BI.Data.MemoryDB
{
    internal class ResultSet : IResultSet, IResultSetInternals
    {
        private string[] _columnnames;
        private List<IResultSetRow> _rows = new List<IResultSetRow>();

        #region IResultSet Members

        /// <summary>
        /// Null until SetColumns has been called.
        /// </summary>
        public string[] ColumnNames
        {
            get
            {
                return _columnnames;
            }
        }

        /// <summary>
        /// Returns the live list, not a copy.
        /// </summary>
        public List<IResultSetRow> Rows
        {
            get
            {
                return _rows;
            }
        }

        #endregion

        #region IResultSetInternals Members

        /// <summary>
        /// Each value array is wrapped in a new ResultSetRow, and the stored order of rows is the
        /// order of the AddRow calls.
        /// </summary>
        public void AddRow(object[] values)
        {
            ResultSetRow Row = new ResultSetRow();
            (Row as IResultSetRowInternals).SetValues(values);
            _rows.Add(Row);
        }

        public void SetColumns(string[] columnNames)
        {
            _columnnames = columnNames;
        }

        #endregion
    }
}
