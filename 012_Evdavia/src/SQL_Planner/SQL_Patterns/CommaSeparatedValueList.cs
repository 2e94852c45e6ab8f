/*
 * Matches a bracketed list of literal values right after an IN comparator, as in Kind IN ('A',
 * 'B'). ToString writes the brackets and the ", " separators itself around the rendered Parts.
 */
using System.Collections.Generic;
using SQL_Planner.Interfaces;

namespace SQL_Planner.SQL_Patterns
{
    /// <summary>
    /// The bracketed value list after IN: ('A', 'B', 3).
    /// </summary>
    public class CommaSeparatedValueList : PatternBase, IArgument
    {
        protected override bool Match(List<object> list, int itsp)
        {
            object left = LeftOf(list, itsp);
            // The IN check ignores case, so "in" also matches; the comparator must be the item
            // just to the left.
            if (!(list[itsp] is OpenRoundBracket) || !(left is Comparator) || ((Comparator)left).AtePortion.ToUpper() != "IN")
                return false;
            int pos = itsp;
            Take(list, ref pos, Is<OpenRoundBracket>, false);
            do
            {
                // At least one value is needed, so IN () fails, and a non-value such as a field
                // name ends the match.
                if (!Take(list, ref pos, Is<IValue>))
                    return false;
            } while (Take(list, ref pos, Is<Comma>, false));
            // The list must close on ")" right after a value; ('A', ) fails.
            return Take(list, ref pos, Is<CloseRoundBracket>, false);
        }

        public override string ToString(Utilities.Renamer renamer)
        {
            List<string> values = new List<string>();
            foreach (object part in Parts)
                values.Add(Render(part, renamer));
            return "(" + string.Join(", ", values) + ")";
        }
    }
}
