/*
 * Recognizes the ROUND function name at the start of SQL text; TryEat matches text that begins
 * with ROUND( in any casing and stores the result it returns in the fields behind AteResult and
 * AtePortion.
 */
namespace Evdavia.UNISQL.SQL_Token_Types.Functions
{
    using SQL_Planner;
    using SQL_Planner.Interfaces;
    using SQL_Planner.SQL_Token_Types;


    public class ROUND : ISQLEater, IFunction2Arg
    {
        private EatResult _eResult;

        private string _atePortion;

        public EatResult TryEat(string SQLDinner)
        {
            EatResult eResult = new EatResult();
            eResult.Eater = this;
            eResult.AteSomething = false;
            eResult.AtePortion = "";

            // Six is the length of ROUND(; shorter text would make Substring throw.
            if (SQLDinner.Length >= 6)
            {
                if (string.Compare(SQLDinner.Substring(0, 6), "ROUND(", true) == 0)
                {
                    eResult.AteSomething = true;
                    // The portion omits the parenthesis: round(x,2) yields round.
                    eResult.AtePortion = SQLDinner.Substring(0, 5);
                }
            }
            _atePortion = eResult.AtePortion;
            _eResult = eResult;
            return eResult;
        }

        public EatResult AteResult
        {
            get { return _eResult; }
            set { _eResult = value; }
        }

        public string AtePortion
        {
            get { return _atePortion; }
            set { _atePortion = value; }
        }

        public override string ToString()
        {
            // Fixed upper-case name, independent of the matched casing.
            return "ROUND";
        }
    }
}
