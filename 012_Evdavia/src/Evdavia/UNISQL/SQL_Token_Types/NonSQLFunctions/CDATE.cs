/*
 * Recognises CDATE followed directly by an opening bracket, in any case, but prints itself as
 * CONVERT. TryEat keeps its result on the instance as well as returning it.
 */
using Evdavia.UNISQL;

using SQL_Planner;
using SQL_Planner.Interfaces;

namespace Evdavia.UNISQL.SQL_Token_Types.NonSQLFunctions
{
    public class CDATE:   ISQLEater, IFunction1Arg
    {

        private EatResult eater_result;

        public EatResult TryEat(string SQLDinner)
        {
            EatResult er = new EatResult();
            er.Eater = this;
            er.AteSomething = false;
            er.AtePortion = "";
            // Without this check, Substring(0, 6) would throw on text shorter than six characters.
            if (SQLDinner.Length >= 6)
            {
                // The true argument makes the comparison ignore case, so "cdate(" matches, but
                // "CDATE (" with a space does not.
                if (string.Compare(SQLDinner.Substring(0, 6), "CDATE(", true)== 0 ) 
                {
                    er.AteSomething = true;
                    // Only the five letters are taken: the bracket must be there but stays in the
                    // text, so "CDATE(x)" gives "CDATE".
                    er.AtePortion = SQLDinner.Substring(0, 5);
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
            return "CONVERT";
        }
    }
}
