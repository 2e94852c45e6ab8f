/*
 * Matches the name of a single-argument RTRIM call at the start of SQL text. The match result is
 * stored on the instance so it can be read later through AtePortion and AteResult.
 */
namespace Evdavia.UNISQL.SQL_Token_Types.Functions
{
    public class RTRIM : SQL_Planner.Interfaces.ISQLEater, SQL_Planner.Interfaces.IFunction1Arg, SQL_Planner.Interfaces.IFunction
    {
        public SQL_Planner.EatResult TryEat(string SQLDinner)
        {
            SQL_Planner.EatResult res = new SQL_Planner.EatResult();

            res.Eater = this;
            res.AteSomething = false;
            res.AtePortion = "";

            // Six characters cover "RTRIM(" exactly. Anything shorter cannot match and returns the
            // default no-match result.
            if (SQLDinner.Length >= 6)
            {
                // The comparison ignores case and requires the bracket directly after the name. So
                // "RTRIM (x)", with a space, does not match, while "rtrim(x)" does and yields
                // AtePortion "rtrim".
                if (string.Compare(SQLDinner.Substring(0, 6), "RTRIM(", true) == 0)
                {
                    res.AteSomething = true;
                    res.AtePortion = SQLDinner.Substring(0, "RTRIM".Length);
                }
            }

            this.AtePortion = res.AtePortion;
            this.AteResult = res;
            return res;
        }

        public override string ToString()
        {
            return "RTRIM";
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
