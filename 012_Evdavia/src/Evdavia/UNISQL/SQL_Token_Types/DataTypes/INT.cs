/*
 * Recognizes the data type name INT at the start of the remaining SQL, when the Utilities check
 * finds whitespace, a round bracket or a comma after it. Each TryEat call also stores its result
 * and eaten text in AteResult and AtePortion.
 */
using SQL_Planner;
using SQL_Planner.Interfaces;
using Evdavia.UNISQL.Interfaces;

namespace Evdavia.UNISQL.SQL_Token_Types.DataTypes
{
    /// <summary>
    /// The data type name INT.
    /// </summary>
    public class INT : ISQLEater, IDataType
    {
        public EatResult TryEat(string SQLDinner)
        {
            EatResult res = new EatResult();
            res.Eater = this;
            res.AteSomething = false;
            res.AtePortion = "";
            if (Utilities.IsBeginMatchAndFollowedByWhiteSpaceOrRoundBracketOrComma("INT", SQLDinner))
            {
                res.AteSomething = true;
                // Three characters, the length of INT. The check on what follows keeps words that
                // only begin with INT from being eaten as this type.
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
            return "INT";
        }
    }
}
