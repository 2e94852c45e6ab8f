/*
 * Filters one table and returns chosen columns: IsEqual and IsIn append a column and its allowed
 * values to two parallel lists, and Execute passes both lists, with the columns to select, to the
 * table's filter method. WHERE and AND only return the same query for chaining.
 */
using System;
using System.Collections.Generic;

namespace Sage.BI.Data.MemoryDB
{
  [System.ObsoleteAttribute]
  class TableSelectQuery:ITableSelectQuery
  {
    private ITable _table;

    private string[] _columnstoselect;

    private List<string> _filtercolumns;

    private List<object[]> _filtervalues;
    
    internal TableSelectQuery(ITable table, string[] columnsToSelect)
    {
      this._table = table;

      this._columnstoselect = columnsToSelect;

      this._filtercolumns = new List<string>();

      this._filtervalues = new List<object[]>();
    }

    public ITableSelectQuery WHERE()
    {
      return this;
    }

    public ITableSelectQuery AND()
    {
      return this;
    }

    /// <summary>
    /// column IsEqual value
    /// </summary>
    public ITableSelectQuery IsEqual(string column, object value)
    {
      _filtercolumns.Add(column);
      // A single value is wrapped in a one-element array so that IsEqual and IsIn store the same
      // shape.
      _filtervalues.Add(new object[] {value});
      return this;
    }

    public ITableSelectQuery IsIn(string column, object[] values)
    {
      _filtercolumns.Add(column);
      _filtervalues.Add(values);
      return this;
    }

    public List<List<Object>> Execute()
    {
      return _table.FilterAndGetColumnsValueList(_filtercolumns.ToArray(), _filtervalues.ToArray(), _columnstoselect);
    }
  }
}
