/*
 * Implements the query step reached after an IN condition by passing the shared ISELECTInternals
 * collector on: AND first sets its take-AND flag and then wraps it in a CONDITIONAND, GROUPBY
 * wraps it in a GROUPBY, and Execute runs the collected query.
 */
using Sage.BI.Data.BIQueryEngine;

namespace Sage.BI.Data.MemoryDB
{
    internal class CONDITIONIN : ICONDITIONIN
    {

        private ISELECTInternals _select;

        internal CONDITIONIN(ISELECTInternals select)
        {
            _select = select;
        }


        public ICONDITIONAND AND
        {
            get
            {
                _select.SetTakeANDFlag(true); 
                ICONDITIONAND cond = new CONDITIONAND(_select);
                return cond;
            }
        }

        public IGROUPBY GROUPBY
        {
            get
            {
                return new GROUPBY(_select); 
           }
        }

        public IResultSet Execute()
        {
            return _select.Execute();
        }

     
    }
}
