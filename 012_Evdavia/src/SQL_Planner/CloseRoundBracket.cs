/*
 * Recognises a single ")" at the start of the remaining SQL text. At most one character is eaten
 * per call, so "))" takes two calls, and the result is both returned and kept in AteResult and
 * AtePortion. CONDITIONCONTAINER compares the rendered ")" when it decides where spaces go.
 */
using SQL_Planner;
using SQL_Planner.Interfaces;

namespace SQL_Planner
{
    /// <summary>
    /// A single ")".
    /// </summary>
    public class CloseRoundBracket : ISQLEater
    {
        public EatResult TryEat(string SQLDinner)
        {
            EatResult res = new EatResult();
            res.Eater = this;
            res.AteSomething = false;
            res.AtePortion = "";
            // length is 1 only for non-empty text starting with ')'; an empty string gives 0 and
            // no match.
            int length = SQLDinner.Length > 0 && SQLDinner[0] == ')' ? 1 : 0;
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
            return ")";
        }
    }
}
