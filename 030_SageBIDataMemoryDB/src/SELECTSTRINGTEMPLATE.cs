/*
 * Step reached after a string-template column in the fluent SELECT chain. Each column-adding
 * method records a table name and then a column with its aggregate type on the shared select, and
 * returns the step for the kind of column just added. SUM also records a default alias built from
 * its arguments. AS names the last column, and FROM sets the source table without adding a column.
 */
namespace Sage.BI.Data.MemoryDB
{
  class SELECTSTRINGTEMPLATE : ISELECTSTRINGTEMPLATE
  {
		ISELECTInternals _select;

		internal SELECTSTRINGTEMPLATE(ISELECTInternals select)
		{
			this._select = select;
		}
		public ISELECTCOLUMNALIAS AS(string aliasName)
		{
			_select.AddColumnAlias(aliasName);
			var rv = (ISELECTCOLUMNALIAS)new SELECTCOLUMNALIAS(this._select);
			return rv;
		}

		public ISELECTCOLUMN COLUMN(string columnName)
		{
			// An empty table name marks an unqualified column, whereas the literal and template
			// columns below pass null.
			this._select.AddColumnTableName("");
			this._select.AddColumn(columnName, SELECT.AggregateTypes.NONE);
			var rv = (ISELECTCOLUMN)new SELECTCOLUMN(this._select);
      return rv;
		}

		public ISELECTTABLECOLUMN COLUMN(string tableName, string columnName)
		{
			this._select.AddColumnTableName(tableName);
			this._select.AddColumn(columnName, SELECT.AggregateTypes.NONE);
			return new SELECTTABLECOLUMN(this._select);
		}
		public ISELECTSUMCOLUMN SUM(string columnName)
		{
			this._select.AddColumnTableName("");
			this._select.AddColumn(columnName, SELECT.AggregateTypes.SUM);
			// Default alias built from the column name, for example SUM("Amount") records
			// "SUM(Amount)".
			_select.AddColumnAlias("SUM(" + columnName + ")");
			return new SELECTSUMCOLUMN(this._select);
		}

		public ISELECTSUMCOLUMN SUM(string tableName, string columnName)
		{
			this._select.AddColumnTableName(tableName);
			this._select.AddColumn(columnName, SELECT.AggregateTypes.SUM);
			// With a table the alias is qualified: SUM("Orders", "Amount") records
			// "SUM(Orders.Amount)".
			_select.AddColumnAlias("SUM(" + tableName + "." + columnName + ")");
			return new SELECTSUMCOLUMN(this._select);
		}

		public ISELECTLITERALVALUE VALUE(object value)
		{
			// Literal columns have neither a table nor a column name; the value itself goes to the
			// select separately.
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
			IFROM rv = new FROM(this._select);
			this._select.SetFROMTableName(tableName);
			return rv;
		}

  }
}
