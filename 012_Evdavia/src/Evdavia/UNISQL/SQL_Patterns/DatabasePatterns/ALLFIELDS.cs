/*
 * Matches a star that stands for the whole select list and always writes it back as *.
 */
using System.Collections.Generic;
using Evdavia.UNISQL.SQL_Patterns.SELECTPatterns;
using Evdavia.UNISQL.SQL_Token_Types.Database;
using SQL_Planner;
using SQL_Planner.SQL_Patterns;

namespace Evdavia.UNISQL.SQL_Patterns.DatabasePatterns
{
    /// <summary>
    /// SELECT * : the star right after SELECT, TOP n or DISTINCT.
    /// </summary>
    public class ALLFIELDS : PatternBase
    {
        protected override bool Match(List<object> list, int itsp)
        {
            object left = LeftOf(list, itsp);
            int pos = itsp;
            // The star is taken only when the item to its left is SELECT, TOP n or DISTINCT;
            // anywhere else it does not match.
            return list[itsp] is STAR && (left is SELECT || left is TOP_N || left is DISTINCT) && Take(list, ref pos, Is<STAR>);
        }

        public override string ToString(Utilities.Renamer renamer)
        {
            return "*";
        }
    }
}
