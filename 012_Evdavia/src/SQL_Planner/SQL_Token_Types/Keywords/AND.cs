/*
 * Recognises the AND boolean keyword at the start of SQL text. Each TryEat call returns its result
 * and also stores it, along with the eaten text, on the instance.
 */
namespace SQL_Planner.SQL_Token_Types.Keywords
{

    internal class AND : SQL_Planner.Interfaces.ISQLEater, SQL_Planner.Interfaces.IKeyword, SQL_Planner.Interfaces.IBooleanOperator
    {

        public EatResult TryEat(string SQLDinner)
        {
            EatResult res = new EatResult();

            res.Eater = this;
            res.AteSomething = false;
            res.AtePortion = "";

            // Unlike the function eaters, no length check guards this call; the helper alone
            // decides the match.
            if (Utilities.IsBeginMatchAndFollowedByWhiteSpace("AND", (SQLDinner)))
            {
                res.AteSomething = true;
                // Only the three letters are eaten, in the input's own casing. For example, "and x
                // = 1" gives AtePortion "and".
                res.AtePortion = SQLDinner.Substring(0, "AND".Length);
            }

            this.AtePortion = res.AtePortion;
            this.AteResult = res;
            return res;
        }

        public override string ToString()
        {
            return "AND";
        }


        #region ISQLEater Members

        private EatResult mvarAteResult;
        public EatResult AteResult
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
