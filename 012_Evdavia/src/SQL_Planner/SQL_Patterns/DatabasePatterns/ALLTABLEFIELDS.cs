/*
 * Matches a word, a period and a star in sequence, as in Orders.*, keeping the word as TableName
 * and all three tokens as consumed parts. It renders as the wrapped table name and ".*", and
 * SQLExecuter takes its presence in the SELECT list as a reason to read tables whole.
 */
using System.Collections.Generic;
using Evdavia.UNISQL.SQL_Token_Types.Database;
using SQL_Planner.SQL_Token_Types.Unknown;

namespace SQL_Planner.SQL_Patterns.DatabasePatterns
{
    /// <summary>
    /// Table.* : every field of one table.
    /// </summary>
    public class ALLTABLEFIELDS : PatternBase
    {
        public string TableName { get; set; }

        protected override bool Match(List<object> list, int itsp)
        {
            if (!Utilities.DoesMixedSQLPatternMatch(new[] { typeof(UNKOWNWord), typeof(Period), typeof(STAR) }, list, itsp))
                return false;
            // The word is kept as written, so an alias such as o.* keeps "o".
            TableName = ((UNKOWNWord)list[itsp]).AtePortion;
            // All three tokens are recorded so that SQLExecuter.Written can rebuild the text.
            for (int i = 0; i < 3; i++)
                ConsumedParts.Add(list[itsp + i]);
            return true;
        }

        public override string ToString(Utilities.Renamer renamer)
        {
            return Utilities.WrapSQLTableOrField(TableName) + ".*";
        }
    }
}
