/*
 * Recognizes the ABS function name at the start of SQL text; TryEat matches only text that begins
 * with ABS( in any casing and stores its result in the fields behind AteResult and AtePortion.
 */
namespace Evdavia.UNISQL.SQL_Token_Types.Functions
{
    using SQL_Planner;
    using SQL_Planner.Interfaces;
    using SQL_Planner.SQL_Token_Types;


    public class ABS : ISQLEater, IFunction1Arg
    {
        private EatResult _eResult;

        private string _atePortion;

        public EatResult TryEat(string SQLDinner)
        {
            EatResult eResult = new EatResult();
            eResult.Eater = this;
            eResult.AteSomething = false;
            eResult.AtePortion = "";

            // Guards Substring, which throws when the text is shorter than four characters.
            if (SQLDinner.Length >= 4)
            {
                if (string.Compare(SQLDinner.Substring(0, 4), "ABS(", true) == 0)
                {
                    eResult.AteSomething = true;
                    // The portion stops before the parenthesis: abs(x) yields abs, in the input's
                    // casing.
                    eResult.AtePortion = SQLDinner.Substring(0, 3);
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
            return "ABS";
        }
    }
}
