/*
 * Recognizes the data type name BIGINT at the start of the remaining SQL, when the Utilities check
 * finds whitespace, a round bracket or a comma after it. Each TryEat call also stores its result
 * and eaten text in AteResult and AtePortion, so these reflect the latest call.
 */
using SQL_Planner;
using SQL_Planner.Interfaces;
using Evdavia.UNISQL.Interfaces;

namespace Evdavia.UNISQL.SQL_Token_Types.DataTypes
{
    /// <summary>
    /// The data type name BIGINT.
    /// </summary>
    public class BIGINT : ISQLEater, IDataType
    {
        public EatResult TryEat(string SQLDinner)
        {
            EatResult res = new EatResult();
            res.Eater = this;
            res.AteSomething = false;
            res.AtePortion = "";
            if (Utilities.IsBeginMatchAndFollowedByWhiteSpaceOrRoundBracketOrComma("BIGINT", SQLDinner))
            {
                res.AteSomething = true;
                // Six is the length of BIGINT, so only the name is eaten and the delimiter after
                // it stays for the next eater.
                res.AtePortion = SQLDinner.Substring(0, 6);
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
            return "BIGINT";
        }
    }
}
