/*
 * Recognizes the REPLACE function name at the start of SQL text; TryEat matches text beginning
 * with REPLACE( in any casing and records the outcome in fields read back through AteResult and
 * AtePortion.
 */
namespace Evdavia.UNISQL.SQL_Token_Types.Functions
{
    using SQL_Planner;
    using SQL_Planner.Interfaces;
    using SQL_Planner.SQL_Token_Types;


    public class REPLACE : ISQLEater, IFunction3Arg
    {
        private EatResult _eResult;

        private string _atePortion;

        public EatResult TryEat(string SQLDinner)
        {
            EatResult eResult = new EatResult();
            eResult.Eater = this;
            eResult.AteSomething = false;
            eResult.AtePortion = "";

            // Eight is the length of REPLACE(; shorter text would make Substring throw.
            if (SQLDinner.Length >= 8)
            {
                if (string.Compare(SQLDinner.Substring(0, 8), "REPLACE(", true) == 0)
                {
                    eResult.AteSomething = true;
                    // Only the name is eaten: Replace(a,b,c) yields Replace, keeping the input's
                    // casing.
                    eResult.AtePortion = SQLDinner.Substring(0, 7);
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
            return "REPLACE";
        }
    }
}
