/*
 * Recognizes a YEAR function call at the start of SQL text, ignoring case, and returns the match
 * as an EatResult. The same result stays in AtePortion and AteResult until the next TryEat call
 * overwrites them. ToString yields DATEPART rather than the eaten name.
 */
using System;
using SQL_Planner.Interfaces;

namespace Evdavia.UNISQL.SQL_Token_Types.Functions
{
    public class YEAR : ISQLEater, IFunction1Arg, IFunction
    {
        #region ISQLEater Members

        public SQL_Planner.EatResult TryEat(string SQLDinner)
        {
            SQL_Planner.EatResult result = new SQL_Planner.EatResult();
            result.Eater = this;
            result.AteSomething = false;
            result.AtePortion = "";

            // Text shorter than five characters cannot hold "YEAR(" and gives an empty,
            // non-matching result.
            if (SQLDinner.Length >= 5)
            {
                if (String.Compare(SQLDinner.Substring(0, 5), "YEAR(", true) == 0)
                {
                    result.AteSomething = true;
                    // Only the name is eaten. For "Year(d)" the portion is "Year" in the input's
                    // casing, which leaves "(" for the next token.
                    result.AtePortion = SQLDinner.Substring(0, 4);
                }
            }

            AtePortion = result.AtePortion;
            AteResult = result;
            return result;
        }

        private SQL_Planner.EatResult ateResult;

        public SQL_Planner.EatResult AteResult
        {
            get { return ateResult; }
            set { ateResult = value; }
        }

        private string atePortion;

        public string AtePortion
        {
            get { return atePortion; }
            set { atePortion = value; }
        }

        #endregion

        public override string ToString()
        {
            return "DATEPART";
        }
    }
}
