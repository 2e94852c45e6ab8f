/*
 * Recognizes the UPPER function name at the start of SQL text; TryEat matches only text that
 * begins with UPPER( in any casing and stores its result in the fields behind AteResult and
 * AtePortion.
 */
namespace Evdavia.UNISQL.SQL_Token_Types.Functions
{
    using SQL_Planner;
    using SQL_Planner.Interfaces;
    using SQL_Planner.SQL_Token_Types;


    public class UPPER : ISQLEater, IFunction1Arg
    {
        private EatResult _eResult;

        private string _atePortion;

        public EatResult TryEat(string SQLDinner)
        {
            EatResult eResult = new EatResult();
            eResult.Eater = this;
            eResult.AteSomething = false;
            eResult.AtePortion = "";

            // Six is the length of UPPER(; shorter text would make Substring throw.
            if (SQLDinner.Length >= 6)
            {
                if (string.Compare(SQLDinner.Substring(0, 6), "UPPER(", true) == 0)
                {
                    eResult.AteSomething = true;
                    // Upper(name) yields Upper: five characters, input casing kept, no
                    // parenthesis.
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
            return "UPPER";
        }
    }
}
