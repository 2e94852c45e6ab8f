/*
 * Recognizes the CASE keyword at the start of SQL text, but only where it can open an expression.
 * The word must be followed by whitespace or end of input. The token eaten just before it, read
 * from Utilities.LastEaten, must be whitespace, a comma or an open round bracket, or absent. The
 * EatResult is returned and kept in AtePortion and AteResult.
 */
using System;
using SQL_Planner.Interfaces;

namespace SQL_Planner.SQL_Token_Types.Keywords
{
    class CASE : ISQLEater, IKeyword
    {
        /// <summary>
        /// matchString must be upper case, because only wholeString is upper-cased before the
        /// search.
        /// </summary>
        private bool IsCASEMatch(String matchString, String wholeString)
        {
            bool isMatch = true;

            String result = wholeString;

            // Requires the match at position zero; a later occurrence, as in "XCASE", returns a
            // nonzero index and fails.
            if (result.ToUpper().IndexOf(matchString) == 0)
            {
                result = result.Substring(matchString.Length);
                // End of input right after the word counts as a match. Otherwise a WhiteSpace
                // eater must eat something, so "CASES" is rejected.
                if (result != "")
                {
                    WhiteSpace ws = new WhiteSpace();
                    EatResult wsrslt = ws.TryEat(result);
                    if (wsrslt.AteSomething == false)
                    {
                        isMatch = false;
                    }
                }
            }
            else
            {
                isMatch = false;
            }

            // Trace: in "x,CASE WHEN" the last token is a Comma, so CASE matches. After an
            // identifier it is refused even when the text matches. With no earlier token the text
            // test decides on its own.
            if (Utilities.LastEaten != null)
            {
                isMatch = isMatch && (Utilities.LastEaten.GetType() == typeof(WhiteSpace) ||
                                      Utilities.LastEaten.GetType() == typeof(Comma) ||
                                      Utilities.LastEaten.GetType() == typeof(OpenRoundBracket));
            }

            return isMatch;
        }

        #region ISQLEater Members

        public EatResult TryEat(string SQLDinner)
        {
            EatResult result = new EatResult();
            result.Eater = this;
            result.AteSomething = false;
            result.AtePortion = "";

            if (IsCASEMatch("CASE", SQLDinner))
            {
                result.AteSomething = true;
                // Four characters are cut from the input, keeping their casing, so "case " eats
                // "case".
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
