/*
 * Recognizes a single closing square bracket at the start of the input. TryEat claims exactly that
 * one character or nothing, and stores the outcome on the instance for later reads through
 * AteResult and AtePortion.
 */
using System;
using SQL_Planner.Interfaces;
using SQL_Planner.SQL_Patterns.DatabasePatterns;

namespace SQL_Planner
{
    class CloseSquareBracket : ISQLEater
    {

        #region IEater Members

        public EatResult TryEat(string SQLDinner)
        {

            EatResult er = new EatResult();
            er.Eater = this;
            er.AteSomething = false;
            er.AtePortion = "";

            // Only the first character is checked, so "]abc" matches and eats "]". The input must
            // be non-empty, because indexing an empty string throws.
            if (SQLDinner[0].ToString() == "]")
            {
                er.AteSomething = true;
                er.AtePortion = SQLDinner.Substring(0, 1);
            }

            // Replaces the previous call's result; after a miss AtePortion is empty.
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
