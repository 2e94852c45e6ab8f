/*
 * Recognizes the CAST function name at the start of SQL text; TryEat matches only text beginning
 * with CAST( in any casing and keeps the latest result in the fields behind AteResult and
 * AtePortion.
 */
namespace Evdavia.UNISQL.SQL_Token_Types.Functions
{
    using SQL_Planner;
    using SQL_Planner.Interfaces;
    using SQL_Planner.SQL_Token_Types;


    public class CAST : ISQLEater, IFunction1Arg
    {
        private EatResult _eResult;

        private string _atePortion;

        public EatResult TryEat(string SQLDinner)
        {
            EatResult eResult = new EatResult();
            eResult.Eater = this;
            eResult.AteSomething = false;
            eResult.AtePortion = "";

            // Guards Substring, which throws on text shorter than five characters.
            if (SQLDinner.Length >= 5)
            {
                if (string.Compare(SQLDinner.Substring(0, 5), "CAST(", true) == 0)
                {
                    eResult.AteSomething = true;
                    // Four characters are taken, dropping the parenthesis: Cast(x AS int) yields
                    // Cast.
                    eResult.AtePortion = SQLDinner.Substring(0, 4);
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
            // Always renders as upper-case CAST, whatever casing was matched.
            return "CAST";
        }
    }
}
