/*
 * Starts a filter condition in the fluent query: each method records on the shared select what is
 * to be filtered, a column or a table's row numbers, and returns the step that takes the values.
 */
namespace Sage.BI.Data.MemoryDB
{
  class CONDITIONONLYIF : ICONDITIONONLYIF
  {
    ISELECTInternals _select;

    internal CONDITIONONLYIF(ISELECTInternals select)
    {
      this._select = select;
    }

    public ICONDITIONCOLUMN COLUMN(string columnName)
    {
      this._select.AddFilterColumn(columnName);
      var rv = (ICONDITIONCOLUMN) new CONDITIONCOLUMN(this._select);
      return rv;
    }

    public ICONDITIONTABLECOLUMN COLUMN(string tableName, string columnName)
    {
      this._select.AddFilterColumn(tableName, columnName);
      return new CONDITIONTABLECOLUMN(this._select);
    }

    public ICONDITIONTABLEROWNUMBERS TABLEROWNUMBERS(string tableName)
    {
      this._select.AddTableForWhichToFilterOutRows(tableName);
      return new CONDITIONTABLEROWNUMBERS(this._select);
    }
  }
}
