/*
 * Recognizes the TODECIMAL function name at the start of SQL text; TryEat matches text beginning
 * with TODECIMAL( in any casing and keeps the returned result in the fields behind AteResult and
 * AtePortion.
 */
namespace Evdavia.UNISQL.SQL_Token_Types.Functions
{
    using SQL_Planner;
    using SQL_Planner.Interfaces;
    using SQL_Planner.SQL_Token_Types;


    public class TODECIMAL : ISQLEater, IFunction1Arg
    {
        private EatResult _eResult;

        private string _atePortion;

        public EatResult TryEat(string SQLDinner)
        {
            EatResult eResult = new EatResult();
            eResult.Eater = this;
            eResult.AteSomething = false;
            eResult.AtePortion = "";

            // Ten is the length of TODECIMAL(; shorter text would make Substring throw.
            if (SQLDinner.Length >= 10)
            {
                if (string.Compare(SQLDinner.Substring(0, 10), "TODECIMAL(", true) == 0)
                {
                    eResult.AteSomething = true;
                    // Nine characters are kept, so todecimal(x) yields todecimal.
                    eResult.AtePortion = SQLDinner.Substring(0, 9);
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
            // Renders as CONVERT rather than the matched name.
            return "CONVERT";
        }
    }
}
