/*
 * Recognizes an ODBC timestamp literal, which starts with the exact text "{ts " and runs through
 * the first closing brace. TryEat scans one character at a time and grows the eaten portion as it
 * goes. The match is kept in AtePortion and AteResult, ToString gives the eaten text, and Alias
 * holds a name set by outside code.
 */
using SQL_Planner.Interfaces;

namespace SQL_Planner.SQL_Token_Types.Literals
{
    class ODBCTimestampLiteral : ISQLEater, IArgument, IOperand, IValue
    {
        #region ISQLEater Members

        public EatResult TryEat(string SQLDinner)
        {
            EatResult result = new EatResult();
            result.Eater = this;
            result.AteSomething = false;
            result.AtePortion = "";

            bool isMatching = false;
            if (SQLDinner.Length >= 4)
            {
                // The comparison is exact and case-sensitive, so "{TS " or "{ts" without the space
                // does not start a match.
                if (SQLDinner.Substring(0, 4) == "{ts ")
                {
                    isMatching = true;
                }
            }

            int i = 0;
            //nb: i is indexed, and starts at '{ts ...'
            while (isMatching == true)
            {
                // Index 0 is the opening brace, so the search for "}" starts at index 1.
                if (i > 0)
                {
                    if (SQLDinner[i].ToString() == "}")
                    {
                        isMatching = false;
                    }
                }
                result.AteSomething = true;
                // The portion is updated before the loop exits, so the closing brace is included.
                // For "{ts 'x'} AND" the eaten text is "{ts 'x'}".
                result.AtePortion = SQLDinner.Substring(0, i + 1);

                i++;
                // Without a closing brace the scan stops at end of input and still reports a match
                // covering the whole remaining text.
                if (i >= SQLDinner.Length)
                {
                    isMatching = false;
                    break;
                }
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

        public override string ToString()
        {
            return AtePortion;
        }

        #endregion

        #region IArgument Members

        /// <summary>
        /// Not touched by TryEat; it is only read and written through the Alias property.
        /// </summary>
        private string alias;

        public string Alias
        {
            get { return alias; }
            set { alias = value; }
        }

        #endregion
    }
}
