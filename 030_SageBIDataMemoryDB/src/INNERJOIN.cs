/*
 * Stage after an inner-join table name; its only step, ON, moves on to choosing the join columns
 * over the same shared select.
 */
namespace Sage.BI.Data.MemoryDB
{
    internal class INNERJOIN : IINNERJOIN
    {
        private ISELECTInternals _select;

        internal INNERJOIN(ISELECTInternals select)
        {
            _select = select;
        }

        #region IINNERJOIN Members

        public IJOINON ON
        {
            get
            {
                return new JOINON(_select);
            }
        }

        #endregion
    }
}
