/*
 * Supplies values for a table-qualified filter column: an equality test is wrapped in a
 * one-element array, so single and list values reach the select in the same form.
 */
namespace Sage.BI.Data.MemoryDB
{
  class CONDITIONTABLECOLUMN : ICONDITIONTABLECOLUMN
  {
    ISELECTInternals _select;

    internal CONDITIONTABLECOLUMN(ISELECTInternals select)
    {
      this._select = select;
    }

    public ICONDITIONEQUALS EQUALSTO(object value)
    {
      this._select.AddFilterColumnValues(new object[] {value });
      var rv = (ICONDITIONEQUALS)new CONDITIONEQUALS(this._select);
      return rv;
    }

    public ICONDITIONIN IN(object[] values)
    {
      this._select.AddFilterColumnValues(values);
      var rv = (ICONDITIONIN)new CONDITIONIN(this._select);
      return rv;
    }
  }
}
