/*
 * Recognizes the keyword ASC at the start of the remaining SQL text and keeps each attempt's
 * result on the instance. ORDERBYItem consumes it after an ordering item but renders nothing for
 * it.
 */
using SQL_Planner;
using SQL_Planner.Interfaces;

namespace SQL_Planner.SQL_Token_Types.Keywords
{
    /// <summary>
    /// The keyword ASC, eaten only when whitespace follows it.
    /// </summary>
    public class ASC : ISQLEater, IKeyword
    {
        public EatResult TryEat(string SQLDinner)
        {
            EatResult res = new EatResult();
            res.Eater = this;
            res.AteSomething = false;
            res.AtePortion = "";
            // The shared Utilities check decides the match. Because white space must follow, a
            // longer word that starts with ASC is not split.
            if (Utilities.IsBeginMatchAndFollowedByWhiteSpace("ASC", SQLDinner))
            {
                res.AteSomething = true;
                // Exactly three characters are eaten, so the white space that follows is left for
                // its own token.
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
            return "ASC";
        }
    }
}
