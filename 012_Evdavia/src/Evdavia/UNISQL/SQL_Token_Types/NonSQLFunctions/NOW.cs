/*
 * Recognises the function name NOW at the start of the remaining SQL text, case-insensitively and
 * only when "(" follows it directly. TryEat returns its result and keeps it in AteResult and
 * AtePortion as well.
 */
using SQL_Planner;
using SQL_Planner.Interfaces;

namespace Evdavia.UNISQL.SQL_Token_Types.NonSQLFunctions
{
    /// <summary>
    /// The function name NOW, eaten only when "(" follows it; the bracket stays for its own eater.
    /// </summary>
    public class NOW : ISQLEater, IFunction
    {
        public EatResult TryEat(string SQLDinner)
        {
            EatResult res = new EatResult();
            res.Eater = this;
            res.AteSomething = false;
            res.AtePortion = "";
            // "NOW (" with a space, or text shorter than four characters, does not match and gives
            // an empty portion.
            if (SQLDinner.Length >= 4 && string.Compare(SQLDinner.Substring(0, 4), "NOW(", true) == 0)
            {
                res.AteSomething = true;
                // Three characters are eaten, the bracket stays in the input.
                res.AtePortion = SQLDinner.Substring(0, 3);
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
            // The token is written out as GETDATE, not as the name that was eaten.
            return "GETDATE";
        }
    }
}
