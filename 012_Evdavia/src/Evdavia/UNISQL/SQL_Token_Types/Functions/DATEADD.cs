/*
 * Recognizes the DATEADD function name at the start of SQL text; TryEat matches only text that
 * begins with DATEADD( in any casing, and each call overwrites the result held for AteResult and
 * AtePortion.
 */
namespace Evdavia.UNISQL.SQL_Token_Types.Functions
{
    using SQL_Planner;
    using SQL_Planner.Interfaces;
    using SQL_Planner.SQL_Token_Types;


    public class DATEADD : ISQLEater, IFunction3Arg, IArgument
    {
        private EatResult _eResult;

        private string _atePortion;

        public EatResult TryEat(string SQLDinner)
        {
            EatResult eResult = new EatResult();
            eResult.Eater = this;
            eResult.AteSomething = false;
            eResult.AtePortion = "";

            // Guards Substring, which throws on text shorter than eight characters.
            if (SQLDinner.Length >= 8)
            {
                if (string.Compare(SQLDinner.Substring(0, 8), "DATEADD(", true) == 0)
                {
                    eResult.AteSomething = true;
                    // Seven characters are kept, so dateadd(d,1,x) yields dateadd without the
                    // parenthesis.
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
            return "DATEADD";
        }
    }
}
