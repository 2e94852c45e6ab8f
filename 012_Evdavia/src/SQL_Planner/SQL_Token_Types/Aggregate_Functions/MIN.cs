/*
 * Recognises the MIN aggregate at the start of the text, ignoring case, and records the attempt
 * both in the returned result and on the instance itself.
 */
using System;
using SQL_Planner.Interfaces;
using SQL_Planner;

namespace SQL_Planner.SQL_Token_Types.Aggregate_Functions
{
    class MIN : ISQLEater, IAggregateFunc, IFunction1Arg
    {
        EatResult _AteResult;
        public EatResult TryEat(string SQLDinner)
        {
            EatResult r = new EatResult();
            r.Eater = this;
            r.AteSomething = false;
            r.AtePortion = "";
            // All four characters "MIN(" must match, but only the three letters are eaten, so the
            // bracket stays in the text for the next eater. The length check keeps Substring(0, 4)
            // from throwing on shorter input such as "MIN".
            if( SQLDinner.Length >= 4)
            if (String.Compare(SQLDinner.Substring(0, 4), "MIN(", true) == 0)
            {
                r.AteSomething = true;
                r.AtePortion = SQLDinner.Substring(0, 3);

            }

            this.AtePortion = r.AtePortion;
            this.AteResult = r;
            return (r);
        }

        public EatResult AteResult
        {
            get
            {
                return _AteResult;
            }
            set
            {
                _AteResult = value;
            }
        }

        string _AtePortion;
        public string AtePortion
        {
            get { return _AtePortion; }
            set { _AtePortion = value; }
        }

        public override string ToString()
        {
            return "MIN";
        }

    }
}
