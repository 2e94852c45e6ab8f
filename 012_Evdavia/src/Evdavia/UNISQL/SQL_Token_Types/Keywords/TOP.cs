/*
 * Recognizes the TOP keyword at the start of SQL text and returns the match as an EatResult. The
 * whole-word test is handed to Utilities.IsBeginMatchAndFollowedByWhiteSpace. The result also
 * stays in AtePortion and AteResult until the next call, and ToString always gives "TOP".
 */
using SQL_Planner.Interfaces;

namespace Evdavia.UNISQL.SQL_Token_Types.Keywords
{
    class TOP : ISQLEater, IKeyword
    {
        #region ISQLEater Members

        public SQL_Planner.EatResult TryEat(string SQLDinner)
        {
            SQL_Planner.EatResult result = new SQL_Planner.EatResult();
            result.Eater = this;
            result.AteSomething = false;
            result.AtePortion = "";

            if (SQL_Planner.Utilities.IsBeginMatchAndFollowedByWhiteSpace("TOP", SQLDinner))
            {
                result.AteSomething = true;
                // The three characters are cut from the input rather than taken from the constant,
                // so the portion keeps the input's casing. For "top 5" it is "top".
                result.AtePortion = SQLDinner.Substring(0, 3);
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
            return "TOP";
        }
    }
}
