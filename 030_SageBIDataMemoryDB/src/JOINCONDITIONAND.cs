/*
 * After AND in a join condition, records the left-hand table column on the shared select and
 * returns the step that expects EQUALSTO.
 */
namespace Sage.BI.Data.MemoryDB
{
  class JOINCONDITIONAND : IJOINCONDIONAND
  {
    ISELECTInternals _select;

    internal JOINCONDITIONAND(ISELECTInternals select)
    {
      this._select = select;
    }

    public IJOINCONDITIONCOLUMNLHS COLUMN(string tableName, string columnName)
    {
      this._select.AddJOINColumnLHS(tableName, columnName);
      return new JOINCONDITIONCOLUMNLHS(this._select);
    }

  }
}
