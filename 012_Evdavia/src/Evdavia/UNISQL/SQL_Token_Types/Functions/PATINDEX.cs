/*
 * Matches a PATINDEX call at the start of SQL text, but a match consumes only the function name.
 * Each TryEat call overwrites AtePortion and AteResult with its own outcome, and a failed call
 * resets AtePortion to an empty string.
 */
namespace Evdavia.UNISQL.SQL_Token_Types.Functions
{
    public class PATINDEX : SQL_Planner.Interfaces.ISQLEater, SQL_Planner.Interfaces.IFunction2Arg, SQL_Planner.Interfaces.IFunction
    {
        public SQL_Planner.EatResult TryEat(string SQLDinner)
        {
            SQL_Planner.EatResult res = new SQL_Planner.EatResult();

            res.Eater = this;
            res.AteSomething = false;
            res.AtePortion = "";

            // Nine characters are needed because the comparison covers the name plus its bracket.
            // Shorter input would make Substring throw.
            if (SQLDinner.Length >= 9)
            {
                if (string.Compare(SQLDinner.Substring(0, 9), "PATINDEX(", true) == 0)
                {
                    res.AteSomething = true;
                    // Copies the name from the input, so its original casing is kept. For example,
                    // "PatIndex('%x%', c)" yields "PatIndex".
                    res.AtePortion = SQLDinner.Substring(0, "PATINDEX".Length);
                }
            }

            this.AtePortion = res.AtePortion;
            this.AteResult = res;
            return res;
        }

        public override string ToString()
        {
            return "PATINDEX";
        }

        #region ISQLEater Members

        private SQL_Planner.EatResult mvarAteResult;
        public SQL_Planner.EatResult AteResult
        {
            get
            {
                return mvarAteResult;
            }
            set
            {
                mvarAteResult = value;
            }
        }

        private string mvarAtePortion;
        public string AtePortion
        {
            get
            {
                return mvarAtePortion;
            }
            set
            {
                mvarAtePortion = value;
            }
        }

        #endregion
    }
}
