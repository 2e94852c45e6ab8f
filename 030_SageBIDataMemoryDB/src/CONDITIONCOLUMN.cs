/*
 * Takes the value side of a filter condition: both methods store the values on the shared select
 * as an array and return the matching next stage.
 */
namespace Sage.BI.Data.MemoryDB
{
    internal class CONDITIONCOLUMN : ICONDITIONCOLUMN
    {
        private ISELECTInternals _select;

        internal CONDITIONCOLUMN(ISELECTInternals select)
        {
            _select = select;
        }

        /// <summary>
        /// A single value is wrapped in a one-element array, so EQUALSTO(5) records {5}, the same
        /// shape that IN(new object[] {5}) records.
        /// </summary>
        public ICONDITIONEQUALS EQUALSTO(object value)
        {
            _select.AddFilterColumnValues( new object[] { value });

            ICONDITIONEQUALS result = new MemoryDB.CONDITIONEQUALS(_select);
            return result;
        }

        public ICONDITIONIN IN(object[] values)
        {
            _select.AddFilterColumnValues(values);

            ICONDITIONIN result = new MemoryDB.CONDITIONIN(_select);
            return result;
        }
    }
}
