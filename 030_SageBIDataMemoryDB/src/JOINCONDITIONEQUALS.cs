/*
 * Completes a join equality by recording the right-hand table and column on the shared select,
 * after the left-hand column recorded in the previous step.
 */
namespace Sage.BI.Data.MemoryDB
{
  class JOINCONDITIONEQUALS:IJOINCONDITIONEQUALS
  {
    ISELECTInternals _select;

    internal JOINCONDITIONEQUALS(ISELECTInternals select)
    {
      this._select = select;
    }

    public IJOINCONDITIONCOLUMNRHS COLUMN(string tableName, string columnName)
    {
      this._select.AddJOINColumnRHS(tableName, columnName);
      return new JOINCONDITIONCOLUMNRHS(this._select);
    }
  }
}
