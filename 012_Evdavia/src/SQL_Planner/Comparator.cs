/*
 * Recognizes a comparison operator at the start of SQL text: a symbol such as "<=" or "=", or the
 * word operators IN and LIKE. TryEat takes the leading one, two and four characters as candidates
 * and tests them against an ordered list, eating the first entry that equals a candidate. The
 * result is kept in AtePortion and AteResult, and ToString returns the eaten text in upper case.
 */
using System;
using System.Collections.Generic;
using SQL_Planner.Interfaces;

namespace SQL_Planner
{
    public class Comparator : ISQLEater
    {

        #region ISQLEater Members
        EatResult ateResult;
        public EatResult AteResult
        {
            get { return ateResult; }
            set { ateResult = value; }
        }
        string atePortion;
        public string AtePortion
        {
            get { return atePortion; }
            set { atePortion = value; }
        }

        public override string ToString()
        {
            // Valid only after TryEat has set AtePortion; a failed eat leaves it empty, so this
            // returns "".
            return this.AtePortion.ToUpper();
        }

        #endregion

        #region ISQLEater Members

        public EatResult TryEat(string SQLDinner)
        {
            // The order is significant. Two-character symbols come before "<" and ">", so "<=5" is
            // eaten as "<=" rather than "<".
            List<string> comparators = new List<string>();

            comparators.Add("<=");
            comparators.Add(">=");
            comparators.Add("<>");
            comparators.Add("<");
            comparators.Add(">");
            comparators.Add("=");

            comparators.Add("IN");
            comparators.Add("LIKE");


            EatResult result = new EatResult();
            result.Eater = this;
            result.AteSomething = false;
            result.AtePortion = "";

            // These are the candidates of length one, two and four. Each stays empty when the
            // input is too short, and an empty candidate matches no list entry.
            string possibleComparator1 = "";
            string possibleComparator2 = "";
            string possibleComparator4 = "";
            if (SQLDinner.Length > 0)
            {
                possibleComparator1 = SQLDinner[0].ToString().ToUpper();
            }
            if (SQLDinner.Length > 1)
            {
                possibleComparator2 = SQLDinner.Substring(0, 2).ToUpper();
                // "IN" at the very end of the input has no following character to check, so it is
                // kept as a match.
                if (possibleComparator2 == "IN")
                {
                    //Check character after 'IN', to ensure its a space
                    if (SQLDinner.Length > 2)
                    {
                        string afterIN = SQLDinner.Substring(2, 1);
                        // Any non-whitespace other than "(" after IN clears the candidate, so
                        // "INNER" is not eaten as IN.
                        if (afterIN != " " &&
                            afterIN != "(" &&
                            afterIN != "\r" &&
                            afterIN != "\n" &&
                            afterIN != "\t")
                        {
                            possibleComparator2 = "";
                        }
                    }
                }
            }
            if (SQLDinner.Length > 3)
            {
                possibleComparator4 = SQLDinner.Substring(0, 4).ToUpper();
                // LIKE also accepts end of input, but unlike IN it does not accept "(" after it.
                // "LIKE(" or "LIKEX" clears the candidate.
                if (possibleComparator4 == "LIKE")
                {
                    //Check character after 'LIKE', to ensure its a space
                    if (SQLDinner.Length > 4)
                    {
                        string afterLIKE = SQLDinner.Substring(4, 1);
                        if (afterLIKE != " " &&
                            afterLIKE != "\r" &&
                            afterLIKE != "\n" &&
                            afterLIKE != "\t")
                        {
                            possibleComparator4 = "";
                        }
                    }
                }
            }

            // Trace for "<>1": the one-character candidate is "<" and the two-character candidate
            // is "<>". "<=" and ">=" fail, and "<>" then matches the two-character candidate, so
            // two characters are eaten.
            foreach (string comparator in comparators)
            {
                if (possibleComparator1 == comparator || 
                    possibleComparator2 == comparator || 
                    possibleComparator4 == comparator)
                {

                    result.AteSomething = true;
                    // The length comes from the list entry, but the text is cut from the input, so
                    // "in (" eats "in" and ToString later gives "IN".
                    result.AtePortion = SQLDinner.Substring(0, comparator.Length);
                    break;
                }
            }
            AtePortion = result.AtePortion;
            AteResult = result;
            return result;
        }

        #endregion
    }
}
