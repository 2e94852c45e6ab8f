/*
 * Wraps the DISTINCT keyword token as a pattern of its own, which ALLFIELDS accepts to the left of
 * a star.
 */
using System.Collections.Generic;
using SQL_Planner;
using SQL_Planner.SQL_Patterns;

namespace Evdavia.UNISQL.SQL_Patterns.SELECTPatterns
{
    /// <summary>
    /// DISTINCT in a SELECT list.
    /// </summary>
    public class DISTINCT : PatternBase
    {
        protected override bool Match(List<object> list, int itsp)
        {
            int pos = itsp;
            // The full name separates the keyword token from this class of the same name.
            return list[pos] is SQL_Token_Types.Keywords.DISTINCT && Take(list, ref pos, Is<SQL_Token_Types.Keywords.DISTINCT>);
        }

        public override string ToString(Utilities.Renamer renamer)
        {
            return "DISTINCT";
        }
    }
}
