/*
 * Recognizes a string or number literal that stands alone as an item of a SELECT list, and writes
 * it back out with an optional alias. Match accepts the token only when it has the literal type,
 * lies inside the select list, and sits right after SELECT, TOP n, DISTINCT or a comma. ToString
 * prints the matched token, then AS and the wrapped alias when one is set.
 */
using System.Collections.Generic;
using Evdavia.UNISQL.Interfaces;
using SQL_Planner;
using SQL_Planner.SQL_Patterns;
using SQL_Planner.SQL_Token_Types.Literals;

namespace Evdavia.UNISQL.SQL_Patterns.SELECTPatterns
{
    /// <summary>
    /// A literal that stands as a field of the SELECT list, as in SELECT 'A' AS Kind, 1, ...
    /// </summary>
    public abstract class LiteralField<T> : PatternBase, ILiteralSELECTField
    {
        /// <summary>
        /// When null or empty, ToString writes the bare literal with no AS clause.
        /// </summary>
        public string Alias { get; set; }

        protected override bool Match(List<object> list, int itsp)
        {
            if (!(list[itsp] is T) || !InSELECTList(list, itsp))
                return false;
            object left = LeftOf(list, itsp);
            // Any other left neighbour means the literal is not the start of its own field, so the
            // match fails.
            if (!(left is SELECT || left is TOP_N || left is DISTINCT || left is Comma))
                return false;
            int pos = itsp;
            return Take(list, ref pos, Is<T>);
        }

        public override string ToString(Utilities.Renamer renamer)
        {
            return Parts[0].ToString() + (string.IsNullOrEmpty(Alias) ? "" : " AS " + Utilities.WrapSQLTableOrField(Alias));
        }
    }

    public class StringLiteralField : LiteralField<SingleQuoteStringLiteral> { }

    public class NumberLiteralField : LiteralField<NumberLiteral> { }
}
