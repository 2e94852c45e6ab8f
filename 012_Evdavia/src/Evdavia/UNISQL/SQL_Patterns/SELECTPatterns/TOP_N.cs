/*
 * Matches the keyword TOP followed by a number literal, and keeps that number in N, which ToString
 * writes back as TOP n.
 */
using System.Collections.Generic;
using SQL_Planner;
using SQL_Planner.SQL_Patterns;
using SQL_Planner.SQL_Token_Types.Literals;

namespace Evdavia.UNISQL.SQL_Patterns.SELECTPatterns
{
    /// <summary>
    /// TOP n in a SELECT list.
    /// </summary>
    public class TOP_N : PatternBase
    {
        public int N { get; set; }

        protected override bool Match(List<object> list, int itsp)
        {
            int pos = itsp;
            if (!(list[pos] is SQL_Token_Types.Keywords.TOP) || !Take(list, ref pos, Is<SQL_Token_Types.Keywords.TOP>))
                return false;
            if (!Take(list, ref pos, Is<NumberLiteral>))
                return false;
            // The number is read from Parts[1], the slot after TOP, so TOP 5 gives N = 5.
            // int.Parse throws FormatException on text such as 5.5 instead of the match returning
            // false.
            N = int.Parse(((NumberLiteral)Parts[1]).AtePortion);
            return true;
        }

        public override string ToString(Utilities.Renamer renamer)
        {
            return "TOP " + N;
        }
    }
}
