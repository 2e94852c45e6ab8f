/*
 * Recognises the name of a three-argument SUBSTRING call at the start of SQL text. The outcome is
 * returned to the caller and also kept on the instance in AtePortion and AteResult, replacing any
 * earlier result, including with an empty portion on failure.
 */
namespace Evdavia.UNISQL.SQL_Token_Types.Functions
{
    public class SUBSTRING : SQL_Planner.Interfaces.ISQLEater, SQL_Planner.Interfaces.IFunction3Arg, SQL_Planner.Interfaces.IFunction
    {
        public SQL_Planner.EatResult TryEat(string SQLDinner)
        {
            SQL_Planner.EatResult res = new SQL_Planner.EatResult();

            res.Eater = this;
            res.AteSomething = false;
            res.AtePortion = "";

            if (SQLDinner.Length >= 10)
            {
                // The first ten characters must equal "SUBSTRING(" ignoring case. The length test
                // above keeps Substring(0, 10) in range.
                if (string.Compare(SQLDinner.Substring(0, 10), "SUBSTRING(", true) == 0)
                {
                    res.AteSomething = true;
                    // Only nine characters are eaten, so the bracket is left behind:
                    // "substring(s,1,2)" gives AtePortion "substring", with "(s,1,2)" still to
                    // parse.
                    res.AtePortion = SQLDinner.Substring(0, "SUBSTRING".Length);
                }
            }

            this.AtePortion = res.AtePortion;
            this.AteResult = res;
            return res;
        }

        public override string ToString()
        {
            return "SUBSTRING";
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
