namespace Sage.BI.Data.MemoryDB
{
	/// <summary>
	/// Step reached after a SUM column in the fluent SELECT chain, offering the same exits as the
	/// other column steps. AS names the last column, further COLUMN, SUM, VALUE and STRINGTEMPLATE
	/// calls append entries to the shared select, and FROM sets the table. Each append records the
	/// table name before the column and its aggregate type.
	/// </summary>
	class SELECTSUMCOLUMN : ISELECTSUMCOLUMN
	{
		ISELECTInternals _select;

		internal SELECTSUMCOLUMN(ISELECTInternals select)
		{
			this._select = select;
		}
		/// <summary>
		/// Called right after SUM, this alias reaches the select after the default SUM(...) alias
		/// that SUM already recorded, so the select receives two alias calls for that column.
		/// </summary>
		public ISELECTCOLUMNALIAS AS(string aliasName)
		{
			_select.AddColumnAlias(aliasName);
			var rv = (ISELECTCOLUMNALIAS)new SELECTCOLUMNALIAS(this._select);
			return rv;
		}

		public ISELECTCOLUMN COLUMN(string columnName)
		{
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
			// Unqualified column: an empty table name, unlike the null used for literal and
			// template columns.
			this._select.AddColumnTableName("");
			this._select.AddColumn(columnName, SELECT.AggregateTypes.SUM);
			_select.AddColumnAlias("SUM(" + columnName + ")");
			return new SELECTSUMCOLUMN(this._select);
		}

		public ISELECTSUMCOLUMN SUM(string tableName, string columnName)
		{
			this._select.AddColumnTableName(tableName);
			this._select.AddColumn(columnName, SELECT.AggregateTypes.SUM);
			_select.AddColumnAlias("SUM(" + tableName + "." + columnName + ")");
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
			// The FROM step is created before the table name is set; its constructor only stores
			// the select, so the order has no effect here.
			var rv = (IFROM)new FROM(this._select);
			this._select.SetFROMTableName(tableName);
			return rv;
		}
	}
}
