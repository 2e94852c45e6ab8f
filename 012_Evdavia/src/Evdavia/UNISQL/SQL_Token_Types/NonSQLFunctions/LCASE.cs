/*
 * Recognises LCASE followed by an opening bracket at the start of SQL text and stores each outcome
 * on the instance. The token renders itself as LOWER.
 */
namespace Evdavia.UNISQL.SQL_Token_Types.NonSQLFunctions
{

    public class LCASE : SQL_Planner.Interfaces.ISQLEater, SQL_Planner.Interfaces.IFunction1Arg, SQL_Planner.Interfaces.IFunction
    {
        public SQL_Planner.EatResult TryEat(string SQLDinner)
        {
            SQL_Planner.EatResult res = new SQL_Planner.EatResult();

            res.Eater = this;
            res.AteSomething = false;
            res.AtePortion = "";

            // Below six characters the Substring call would throw, so such input is returned as a
            // no-match.
            if (SQLDinner.Length >= 6)
            {
                // Matching ignores case and needs the bracket right after the name. For example,
                // "lcase(name)" eats "lcase" and leaves "(name)".
                if (string.Compare(SQLDinner.Substring(0, 6), "LCASE(", true) == 0)
                {
                    res.AteSomething = true;
                    res.AtePortion = SQLDinner.Substring(0, "LCASE".Length);
                }
            }

            this.AtePortion = res.AtePortion;
            this.AteResult = res;
            return res;
        }

        /// <summary>
        /// Returns "LOWER" rather than the matched name, so text built from this token's ToString
        /// shows LOWER, not LCASE.
        /// </summary>
        public override string ToString()
        {
            return "LOWER";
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
