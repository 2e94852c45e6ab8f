/*
 * Recognizes the table that directly follows FROM in the mixed list of tokens and patterns, and
 * stores it as a TABLESPECIFIER with an optional numeric connection prefix and an optional alias.
 * Rendering uses only that specifier.
 */
using System.Collections.Generic;
using SQL_Planner.SQL_Patterns.DatabasePatterns;
using SQL_Planner.SQL_Token_Types.Keywords;
using SQL_Planner.SQL_Token_Types.Literals;
using SQL_Planner.SQL_Token_Types.Unknown;

namespace SQL_Planner.SQL_Patterns
{
    /// <summary>
    /// The table right after FROM: [n.]Table [[AS] Alias].
    /// </summary>
    public class FIRSTTABLE : PatternBase
    {
        public TABLESPECIFIER Table { get; set; }

        protected override bool Match(List<object> list, int itsp)
        {
            // The start item must be a word or a number, and the nearest item before it that is
            // not white space must be FROM; in any other place the match is left to other
            // patterns.
            if (!(list[itsp] is UNKOWNWord || list[itsp] is NumberLiteral) || !(LeftOf(list, itsp) is FROM))
                return false;
            Table = new TABLESPECIFIER();
            int pos = itsp;
            if (Take(list, ref pos, Is<NumberLiteral>))
            {
                // For "2.Orders" the number token gives ConnectionID. The period after it is
                // required, but it is not kept in Parts.
                Table.ConnectionID = ((NumberLiteral)list[itsp]).AtePortion;
                if (!Take(list, ref pos, Is<Period>, false))
                    return false;
            }
            if (!Take(list, ref pos, Is<UNKOWNWord>))
                return false;
            Table.TableName = ((UNKOWNWord)Parts[Parts.Count - 1]).AtePortion;
            int aliasStart = pos;
            int consumed = ConsumedParts.Count;
            // AS is optional, but once AS is taken a word must follow it, otherwise the whole
            // match fails.
            bool hasAs = Take(list, ref pos, Is<AS>, false);
            if (Take(list, ref pos, Is<UNKOWNWord>, false))
                Table.AliasName = ((UNKOWNWord)ConsumedParts[ConsumedParts.Count - 1]).AtePortion;
            else if (hasAs)
                return false;
            else
                ConsumedParts.RemoveRange(consumed, ConsumedParts.Count - consumed);
            return true;
        }

        public override string ToString(Utilities.Renamer renamer)
        {
            return Table.ToString();
        }
    }
}
