/*
 * Pairs a CONDITION with an ANDOR value typed as object, so any value can be stored there and
 * readers must test or cast it before use.
 */
namespace SQL_Planner.SQL_Patterns.WHEREPatterns
{
    class CONDITIONListItem
    {
        private object _andor;
        public object ANDOR
        {
            set
            {
                _andor = value;
            }
            get
            {
                return _andor;
            }
        }

        private CONDITION _condition;
        public CONDITION Condition
        {
            set
            {
                _condition = value;
            }
            get
            {
                return _condition;
            }
        }
    }
}
