/*
 * Follows a left-hand join column; EQUALSTO records nothing and only leads to the step that takes
 * the right-hand column.
 */
namespace Sage.BI.Data.MemoryDB
{
  class JOINCONDITIONCOLUMNLHS : IJOINCONDITIONCOLUMNLHS
  {
    ISELECTInternals _select;

    internal JOINCONDITIONCOLUMNLHS(ISELECTInternals select)
    {
      this._select = select;
    }

    public IJOINCONDITIONEQUALS EQUALSTO
    {
      get
      {
        return new JOINCONDITIONEQUALS(this._select);
      }
    }
  }
}
