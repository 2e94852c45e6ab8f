/*
 * Recognizes the start of a CSTR( call at the front of the input and claims only the function
 * name, leaving the opening parenthesis for whatever parses next. As with the other eaters, TryEat
 * records its result on the instance and overwrites any earlier one.
 */
using System;
using SQL_Planner;
using SQL_Planner.Interfaces;
using SQL_Planner.SQL_Patterns.DatabasePatterns;

namespace Evdavia.UNISQL.SQL_Token_Types.NonSQLFunctions
{
    public class CSTR : ISQLEater, IFunction1Arg, IFunction
    {
        #region ISQLPatternEater Members

        public SQL_Planner.EatResult TryEat(string SQLDinner)
        {
            EatResult er = new EatResult();
            er.Eater = this;
            er.AteSomething = false;
            er.AtePortion = "";

            // The length guard keeps Substring from throwing on input shorter than five
            // characters, and the prefix test ignores case.
            if (SQLDinner.Length >= ("CSTR(").Length)
                if (string.Compare(SQLDinner.Substring(0, ("CSTR(").Length), "CSTR(", true) == 0)
                {
                    er.AteSomething = true;
                    // Only four characters are eaten, so "cstr(x)" gives AtePortion "cstr" in the
                    // input's own casing.
                    er.AtePortion = SQLDinner.Substring(0, ("CSTR").Length);
                }

            AtePortion = er.AtePortion;
            AteResult = er;
            return er;
        }

        #endregion

        #region IArgument Members

        private EatResult _eatresult;
        private string _strAtePortion;
        public EatResult AteResult { get { return _eatresult; } set { _eatresult = value; } }
        public String AtePortion { get { return _strAtePortion; } set { _strAtePortion = value; } }

        #endregion

        /// <summary>
        /// ToString does not reflect the eaten text; it always returns CONVERT.
        /// </summary>
        public override String ToString()
        {
            return "CONVERT";
        }
    }

}
