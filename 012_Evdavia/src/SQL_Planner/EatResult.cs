/*
 * Carries the outcome of one TryEat attempt: which eater ran, whether it matched and the text it
 * consumed. It also holds a character offset, which the scanner sets after the match; the eater
 * does not set it.
 */
using SQL_Planner;
using SQL_Planner.Interfaces;

namespace SQL_Planner
{
    public class EatResult
    {
        ISQLEater _Eater;
        public ISQLEater Eater
        {
            get { return _Eater; }
            set { _Eater = value; }
        }

        string _AtePortion;
        public string AtePortion
        {
            get { return _AtePortion; }
            set { _AtePortion = value; }
        }
 
        bool _AteSomething;
        public bool AteSomething
        {
            get { return _AteSomething; }
            set { _AteSomething = value; }
        }

        int _OriginalBeforeEatPtr;
        public int OriginalBeforeEatPtr
        {
            get { return _OriginalBeforeEatPtr; }
            set { _OriginalBeforeEatPtr = value; }
        }
       

    }
}
