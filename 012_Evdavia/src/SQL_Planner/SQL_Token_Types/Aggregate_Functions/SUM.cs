/*
 * Recognizes a SUM aggregate call at the start of SQL text, matching "SUM(" in any casing, and
 * keeps the outcome in AteResult and AtePortion for reading after TryEat.
 */
using System;
using SQL_Planner.Interfaces;

namespace SQL_Planner.SQL_Token_Types.Aggregate_Functions
{
    // SUM(
    internal class SUM : ISQLEater, IAggregateFunc, IFunction1Arg, IFunction
    {
        public EatResult TryEat(string SQLDinner)
        {
            EatResult result = new EatResult();
            result.Eater = this;
            result.AteSomething = false;
            result.AtePortion = "";

            // Shorter inputs skip the check, since Substring(0, 4) would throw on them.
            if (SQLDinner.Length >= 4)
                if (String.Compare(SQLDinner.Substring(0, 4), "SUM(", true) == 0)
                {
                    result.AteSomething = true;
                    // Only three characters are taken, so the parenthesis stays unconsumed;
                    // "sum(x)" yields "sum" in its original casing.
                    result.AtePortion = SQLDinner.Substring(0, 3);
                }
            // Stored on every call, misses included, so both properties reflect only the latest
            // attempt.
            this.AtePortion = result.AtePortion;
            this.AteResult = result;
            return result;
        }

        private EatResult m_AteResult;
        public EatResult AteResult
        {
            get
            {
                return this.m_AteResult;
            }
            set
            {
                m_AteResult = value;
            }
        }

        private string m_AtePortion;
        public string AtePortion
        {
            get
            {
                return m_AtePortion;
            }
            set
            {
                m_AtePortion = value;
            }
        }

        public override string ToString()
        {
            return "SUM";
        }
    }
}
