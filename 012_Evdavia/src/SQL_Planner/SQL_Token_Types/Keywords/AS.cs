/*
 * Recognizes the AS keyword at the start of SQL text. The whole-word test is handed to
 * Utilities.IsBeginMatchAndFollowedByWhiteSpace. The EatResult is returned and also kept in
 * AtePortion and AteResult.
 */
using SQL_Planner.Interfaces;

namespace SQL_Planner.SQL_Token_Types.Keywords
{
    class AS : ISQLEater, IKeyword
    {
        #region ISQLEater Members

        public EatResult TryEat(string SQLDinner)
        {
            EatResult result = new EatResult();
            result.Eater = this;
            result.AteSomething = false;
            result.AtePortion = "";

            if (Utilities.IsBeginMatchAndFollowedByWhiteSpace("AS", SQLDinner))
            {
                result.AteSomething = true;
                // The two characters are cut from the input, so "as t" eats "as" with its original
                // casing.
                result.AtePortion = SQLDinner.Substring(0, 2);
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
