/*
 * Recognizes the SELECT keyword at the start of the input. A Utilities helper decides whether the
 * input qualifies by checking both the keyword and what follows it. On a hit, TryEat claims
 * exactly the keyword's six characters and records the result on the instance.
 */
using System;
using SQL_Planner.Interfaces;

namespace SQL_Planner
{
    class SELECT : ISQLEater, IKeyword
    {

        #region IEater Members

        public EatResult TryEat(string SQLDinner)
        {

            EatResult er = new EatResult();
            er.Eater = this;
            er.AteSomething = false;
            er.AtePortion = "";

            if (Utilities.IsBeginMatchAndFollowedByWhiteSpace("SELECT", SQLDinner))
            {
                er.AteSomething = true;
                // Eats the six keyword characters as they appear in the input and leaves the
                // following whitespace for the next eater.
                er.AtePortion = SQLDinner.Substring(0, "SELECT".Length);
            }

            // Each call replaces the stored result; after a miss AtePortion is empty.
            AtePortion = er.AtePortion;
            AteResult = er;
            return er;
        }

        #endregion

        #region ISQLPatternEater Members
        private EatResult _EatResult;
        private string _strAtePortion;
        public EatResult AteResult
        {
            get
            {
                return _EatResult;
            }
            set
            {
                _EatResult = value;
            }
        }
        public String AtePortion
        {
            get
            {
                return _strAtePortion;
            }
            set
            {
                _strAtePortion = value;
            }
        }


        #endregion

    }
}
