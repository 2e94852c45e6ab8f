/*
 * Recognizes a DATEPART unit argument, such as year, qq or ms, when the whole input string equals
 * one of a fixed set of lowercase names. TryEat builds an EatResult that claims either the entire
 * input or nothing. It then stores that result and its eaten text on the instance, so AtePortion,
 * AteResult and ToString reflect only the most recent call. The token cannot carry an alias,
 * because both Alias accessors throw.
 */
using System;
using SQL_Planner;
using SQL_Planner.Interfaces;

namespace Evdavia.UNISQL.SQL_Token_Types.Functions
{
    public class DATEPART_DATEPARTARG : ISQLEater, IArgument, IOperand
    {
        #region ISQLPatternEater Members

        /// <summary>
        /// The comparison is exact and case-sensitive, with no prefix matching: "yyyy" matches but
        /// "YYYY" and "yyyy," do not, so the caller must pass just the candidate word.
        /// </summary>
        public SQL_Planner.EatResult TryEat(string SQLDinner)
        {

            // Starts as a failed match with an empty portion, and only a hit below changes it.
            EatResult er = new EatResult();
            er.Eater = this;
            er.AteSomething = false;
            er.AtePortion = "";

            Boolean match = false;

            // Every listed name leads to the same outcome, so the switch only tests set
            // membership; an empty or null string falls through to default and leaves match false.
            switch (SQLDinner)
            {
                case "year":
                    match = true;
                    break;
                case "yyyy":
                    match = true;
                    break;
                case "yy":
                    match = true;
                    break;
                case "quarter":
                    match = true;
                    break;
                case "qq":
                    match = true;
                    break;
                case "q":
                    match = true;
                    break;
                case "month":
                    match = true;
                    break;
                case "mm":
                    match = true;
                    break;
                case "m":
                    match = true;
                    break;
                case "dayofyear":
                    match = true;
                    break;
                case "dy":
                    match = true;
                    break;
                case "y":
                    match = true;
                    break;
                case "day":
                    match = true;
                    break;
                case "dd":
                    match = true;
                    break;
                case "d":
                    match = true;
                    break;
                case "week":
                    match = true;
                    break;
                case "wk":
                    match = true;
                    break;
                case "ww":
                    match = true;
                    break;
                case "weekday":
                    match = true;
                    break;
                case "dw":
                    match = true;
                    break;
                case "hour":
                    match = true;
                    break;
                case "hh":
                    match = true;
                    break;
                case "minute":
                    match = true;
                    break;
                case "mi":
                    match = true;
                    break;
                case "n":
                    match = true;
                    break;
                case "second":
                    match = true;
                    break;
                case "ss":
                    match = true;
                    break;
                case "s":
                    match = true;
                    break;
                case "millisecond":
                    match = true;
                    break;
                case "ms":
                    match = true;
                    break;
                default:
                    break;
            }

            
            if ( match )
            {
                er.AteSomething = true;
                // On a hit the whole input becomes the eaten portion, so "wk" yields AtePortion
                // "wk".
                er.AtePortion = SQLDinner;
            }

            // The outcome is saved on the instance so later callers can read it without keeping
            // the return value; each call overwrites the previous one.
            AtePortion = er.AtePortion;
            AteResult = er;
            return er;

        }
        #endregion

        #region IArgument Members

        private string _strAtePortion;
        private SQL_Planner.EatResult _EatResult;

        public SQL_Planner.EatResult AteResult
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

        /// <summary>
        /// Returns the last eaten text, which is empty after a failed TryEat and null before any
        /// call.
        /// </summary>
        public override String ToString()
        {
            return this.AtePortion;
        }

        #region IOperand Members

        /// <summary>
        /// Reading or writing an alias always throws, and the message names the concrete type.
        /// </summary>
        public string Alias
        {
            get
            {
                throw (new Exception("Alias not allowed on " + this.GetType().Name));
            }
            set
            {
                throw (new Exception("Alias not allowed on " + this.GetType().Name));
            }
        }

        #endregion
    }
}
