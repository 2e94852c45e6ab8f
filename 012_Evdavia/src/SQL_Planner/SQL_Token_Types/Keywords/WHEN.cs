/*
 * Recognizes the WHEN keyword at the start of SQL text. The whole-word test is handed to
 * Utilities.IsBeginMatchAndFollowedByWhiteSpace. The EatResult is returned and also kept in
 * AtePortion and AteResult.
 */
using SQL_Planner.Interfaces;

namespace SQL_Planner.SQL_Token_Types.Keywords
{
    class WHEN : ISQLEater, IKeyword
    {
        #region ISQLEater Members

        public EatResult TryEat(string SQLDinner)
        {
            EatResult result = new EatResult();
            result.Eater = this;
            result.AteSomething = false;
            result.AtePortion = "";

            if (Utilities.IsBeginMatchAndFollowedByWhiteSpace("WHEN", SQLDinner))
            {
                result.AteSomething = true;
                // Four characters are cut from the input, so "when x" eats "when" with its
                // original casing.
                result.AtePortion = SQLDinner.Substring(0, 4);
            }

            AtePortion = result.AtePortion;
            AteResult = result;

            return result;
        }

        private EatResult ateResult;

        public EatResult AteResult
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
    }
}
