namespace Sage.BI.Data.MemoryDB
{
  /// <summary>
  /// Step reached after a table-qualified column in the fluent SELECT chain. Unlike its sibling
  /// steps, its COLUMN methods cast the shared select to ISELECT and call its own COLUMN, and then
  /// wrap the same select in a new step. SUM, VALUE, STRINGTEMPLATE, AS and FROM record directly on
  /// the select, as the other column steps do.
  /// </summary>
  class SELECTTABLECOLUMN : ISELECTTABLECOLUMN
  {
    ISELECTInternals _select;

    internal SELECTTABLECOLUMN(ISELECTInternals select)
    {
      this._select = select;
    }
    public ISELECTCOLUMNALIAS AS(string aliasName)
    {
      _select.AddColumnAlias(aliasName);
      var rv = (ISELECTCOLUMNALIAS)new SELECTCOLUMNALIAS(this._select);
      return rv;
    }

    /// <summary>
    /// The result of ISELECT.COLUMN is discarded and a fresh SELECTCOLUMN over the same select is
    /// returned. The cast throws InvalidCastException if the select does not also implement
    /// ISELECT.
    /// </summary>
    public ISELECTCOLUMN COLUMN(string columnName)
    {
      ((ISELECT)_select).COLUMN(columnName);
      return new SELECTCOLUMN(this._select);
    }

    public ISELECTTABLECOLUMN COLUMN(string tableName, string columnName)
    {
      ((ISELECT)_select).COLUMN(tableName, columnName);
      return new SELECTTABLECOLUMN(this._select);
    }
    public ISELECTSUMCOLUMN SUM(string columnName)
    {
      this._select.AddColumnTableName("");
      this._select.AddColumn(columnName, SELECT.AggregateTypes.SUM);
      _select.AddColumnAlias("SUM(" + columnName + ")");
      return new SELECTSUMCOLUMN(this._select);
    }

    public ISELECTSUMCOLUMN SUM(string tableName, string columnName)
    {
      this._select.AddColumnTableName(tableName);
      this._select.AddColumn(columnName, SELECT.AggregateTypes.SUM);
      // For example, SUM("Orders", "Amount") records the alias "SUM(Orders.Amount)".
      _select.AddColumnAlias("SUM(" + tableName + "."+columnName + ")");
      return new SELECTSUMCOLUMN(this._select);
    }

    public ISELECTLITERALVALUE VALUE(object value)
    {
      this._select.AddColumnTableName(null);
      this._select.AddColumn(null, SELECT.AggregateTypes.NONE);
      _select.AddSelectLiteralValue(value);
      return new SELECTLITERALVALUE(this._select);
    }

    public ISELECTSTRINGTEMPLATE STRINGTEMPLATE(string template)
    {
      this._select.AddColumnTableName(null);
      this._select.AddColumn(null, SELECT.AggregateTypes.NONE);
      _select.AddSelectStringTemplate(template);
      return new SELECTSTRINGTEMPLATE(this._select);
    }


    public IFROM FROM(string tableName)
    {
      // Here the table name is set before the FROM step is built.
      this._select.SetFROMTableName(tableName);
      var rv = (IFROM)new FROM(this._select);
      return rv;
    }
  }
}
