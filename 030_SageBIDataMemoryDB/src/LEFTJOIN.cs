/*
 * Left-join step whose only exit, ON, hands the shared select to the join-condition step.
 */
namespace Sage.BI.Data.MemoryDB
{
  class LEFTJOIN : ILEFTJOIN
  {
    ISELECTInternals _select;

    internal LEFTJOIN(ISELECTInternals select)
    {
      this._select = select;
    }


    public IJOINON ON
    {
      get
      {
        return new JOINON(this._select);
      }
    }
  }
}
