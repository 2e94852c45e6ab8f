/*
 * Builds a filtered sum over one table column: each IsEqual or IsIn call adds a column and its
 * string values to parallel lists, WHERE and AND just return the query, and Execute hands both
 * lists to the table's SUM.
 */
using System.Collections.Generic;

namespace Sage.BI.Data.MemoryDB
{
  class TableSumQuery:ITableSumQuery
  {
    private ITable _table;

    private string _columntosum;

    private List<string> _filtercolumns;

    private List<string[]> _filtervalues;
    
    internal TableSumQuery(ITable table, string columnToSum)
    {
      this._table = table;
      this._columntosum = columnToSum;
      this._filtercolumns = new List<string>();
      this._filtervalues = new List<string[]>();
    }

    public ITableSumQuery WHERE()
    {
      return this;
    }

    public ITableSumQuery AND()
    {
      return this;
    }

    /// <summary>
    /// column IsEqual value
    /// </summary>
    public ITableSumQuery IsEqual(string column, string value)
    {
      _filtercolumns.Add(column);
      // Equality is stored as a one-value array, the same form IsIn uses.
      _filtervalues.Add(new string[] {value});
      return this;
    }

    public ITableSumQuery IsIn(string column, string[] values)
    {
      _filtercolumns.Add(column);
      _filtervalues.Add(values);
      return this;
    }

    public double Execute()
    {
      return _table.SUM(_columntosum, _filtercolumns.ToArray(), _filtervalues.ToArray());
    }
  }
}
