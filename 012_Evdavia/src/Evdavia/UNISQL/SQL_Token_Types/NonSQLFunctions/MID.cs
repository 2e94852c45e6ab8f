/*
 * Recognizes a MID function call at the start of SQL text, ignoring case, and returns the match as
 * an EatResult. The result is kept in AtePortion and AteResult until the next call. ToString
 * yields SUBSTRING rather than MID, and the type is marked as taking three arguments.
 */
using System;
using SQL_Planner.Interfaces;

namespace Evdavia.UNISQL.SQL_Token_Types.NonSQLFunctions
{
    public class MID : ISQLEater, IFunction3Arg, IFunction
    {
        #region ISQLEater Members

        public SQL_Planner.EatResult TryEat(string SQLDinner)
        {
            SQL_Planner.EatResult result = new SQL_Planner.EatResult();
            result.Eater = this;
            result.AteSomething = false;
            result.AtePortion = "";

            // Text shorter than four characters cannot hold "MID(" and gives an empty,
            // non-matching result.
            if (SQLDinner.Length >= 4)
            {
                if (String.Compare(SQLDinner.Substring(0, 4), "MID(", true) == 0)
                {
                    result.AteSomething = true;
                    // Only the name is eaten. For "mid(s,1,2)" the portion is "mid" in the input's
                    // casing, which leaves "(" for the next token.
                    result.AtePortion = SQLDinner.Substring(0, 3);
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
            return "SUBSTRING";
        }
    }
}
