/*
 * Eats a leading run of letters, digits and underscores as one name token and returns it in an
 * EatResult. The result is also stored in the two properties, which hold the latest attempt only.
 */
using SQL_Planner;
using SQL_Planner.Interfaces;

namespace SQL_Planner.SQL_Token_Types.Unknown
{
    /// <summary>
    /// A name that is no keyword: a table, field or alias.
    /// </summary>
    public class UNKOWNWord : ISQLEater
    {
        /// <summary>
        /// Unicode letters and digits count, and a leading digit is allowed. "Order_2 x" gives 7
        /// and "2abc" gives 4, while "[x]", "$a" or a leading space give 0. A dot ends the run, so
        /// "dbo.T" yields "dbo" only.
        /// </summary>
        private static int WordLength(string s)
        {
            int i = 0;
            while (i < s.Length && (char.IsLetterOrDigit(s[i]) || s[i] == '_'))
                i++;
            return i;
        }

        public EatResult TryEat(string SQLDinner)
        {
            EatResult res = new EatResult();
            res.Eater = this;
            res.AteSomething = false;
            res.AtePortion = "";
            // 0 means the first character is none of the accepted ones, which leaves the result as
            // a miss.
            int length = WordLength(SQLDinner);
            if (length > 0)
            {
                res.AteSomething = true;
                res.AtePortion = SQLDinner.Substring(0, length);
            }
            AtePortion = res.AtePortion;
            AteResult = res;
            return res;
        }

        private EatResult _eResult;
        public EatResult AteResult
        {
            get { return _eResult; }
            set { _eResult = value; }
        }

        private string _atePortion;
        public string AtePortion
        {
            get { return _atePortion; }
            set { _atePortion = value; }
        }

        public override string ToString()
        {
            // The name as eaten, empty after a miss.
            return AtePortion;
        }
    }
}
