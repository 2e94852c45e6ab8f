/*
 * Recognises DAY followed directly by an opening bracket, in any case, and prints itself as
 * DATEPART. TryEat keeps its result on the instance as well as returning it.
 */
using Evdavia.UNISQL;

using SQL_Planner;
using SQL_Planner.Interfaces;

namespace Evdavia.UNISQL.SQL_Token_Types.Functions
{
    public class DAY:   ISQLEater, IFunction1Arg
    {

        private EatResult eater_result;

        public EatResult TryEat(string SQLDinner)
        {
            EatResult er = new EatResult();
            er.Eater = this;
            er.AteSomething = false;
            er.AtePortion = "";
            // Without this check, Substring(0, 4) would throw on text shorter than four
            // characters.
            if (SQLDinner.Length >= 4)
            {
                // The true argument makes the comparison ignore case, so "day(" matches, but "DAY
                // (" with a space does not.
                if (string.Compare(SQLDinner.Substring(0, 4), "DAY(", true)== 0 ) 
                {
                    er.AteSomething = true;
                    // Only "DAY" is taken: the bracket must be there but stays in the text, so
                    // "DAY(x)" gives "DAY".
                    er.AtePortion = SQLDinner.Substring(0, 3);
                }
            }
            this.AtePortion = er.AtePortion;
            this.AteResult = er;
            return er;
        }

        public EatResult AteResult
        {
            set
            {
                eater_result = value;
            }
            get
            {
                return eater_result;
            }
        }

        private string atePortion;
        public string AtePortion
        {
            set
            {
                atePortion = value;
            }
            get
            {
                return atePortion;
            }
        }

        public override string ToString()
        {
            return "DATEPART";
        }
    }
}
