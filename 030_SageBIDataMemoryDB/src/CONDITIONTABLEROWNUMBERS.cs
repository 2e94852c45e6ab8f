/*
 * Completes a row-number filter by passing the row numbers to the shared select and moving on to
 * the IN step.
 */
namespace Sage.BI.Data.MemoryDB
{
  class CONDITIONTABLEROWNUMBERS : ICONDITIONTABLEROWNUMBERS
  {
    ISELECTInternals _select;

    internal CONDITIONTABLEROWNUMBERS(ISELECTInternals select)
    {
      this._select = select;
    }

    public ICONDITIONIN IN(int[] rowNumbers)
    {
      this._select.AddRowsForTableForWhichToFilterOutRows(rowNumbers);
      var rv = (ICONDITIONIN)new CONDITIONIN(this._select);
      return rv;
    }
  }
}
