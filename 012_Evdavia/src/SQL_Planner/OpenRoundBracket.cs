/*
 * Recognises a single opening round bracket at the start of SQL text and keeps the outcome of the
 * last TryEat call in AtePortion and AteResult.
 */
namespace SQL_Planner
{

    internal class OpenRoundBracket : SQL_Planner.Interfaces.ISQLEater
    {

        public EatResult TryEat(string SQLDinner)
        {
            EatResult res = new EatResult();

            res.Eater = this;
            res.AteSomething = false;
            res.AtePortion = "";

            // Only the first character is inspected. With no length check, an empty string throws
            // IndexOutOfRangeException instead of producing a no-match result.
            if (SQLDinner[0].ToString() == "(")
            {
                res.AteSomething = true;
                // Eats exactly one character. For "(a,b)", AtePortion is "(" and the rest of the
                // input is left.
                res.AtePortion = SQLDinner.Substring(0, 1);
            }

            this.AtePortion = res.AtePortion;
            this.AteResult = res;
            return res;
        }

        public override string ToString()
        {
            return "(";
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
