/*
 * Step in the fluent query chain reached after an equality filter: AND sets the AND flag on the
 * shared select and moves on, GROUPBY moves on, and Execute runs the select.
 */
namespace Sage.BI.Data.MemoryDB
{
  class CONDITIONEQUALS : ICONDITIONEQUALS
  {
    ISELECTInternals _select;

    internal CONDITIONEQUALS(ISELECTInternals select)
    {
      this._select = select;
    }
    public ICONDITIONAND AND
    {
      get
      {
        this._select.SetTakeANDFlag(true);
        var rv = (ICONDITIONAND)new CONDITIONAND(this._select);
        return rv;
      }
    }

    public IGROUPBY GROUPBY
    {
      get
      {
        return new GROUPBY(this._select);
      }
    }

    public IResultSet Execute()
    {
      return this._select.Execute();
    }
  }
}
