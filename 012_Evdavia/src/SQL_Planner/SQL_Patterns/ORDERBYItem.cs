/*
 * Matches one ORDER BY entry: an operand that comes right after BY or a comma, then an optional
 * DESC or ASC. Only DESC appears in the output, since ascending is the default order.
 */
using System.Collections.Generic;
using SQL_Planner.SQL_Token_Types.Keywords;

namespace SQL_Planner.SQL_Patterns
{
    /// <summary>
    /// One item of ORDER BY with its direction: a.Name DESC.
    /// </summary>
    public class ORDERBYItem : PatternBase
    {
        public object Item { get; set; }
        public bool Descending { get; set; }

        protected override bool Match(List<object> list, int itsp)
        {
            object left = LeftOf(list, itsp);
            if (!IsOperand(list[itsp]) || !(left is BY || left is Comma))
                return false;
            int pos = itsp;
            Take(list, ref pos, IsOperand);
            // Parts[0] is the operand, because the direction keywords are taken without
            // keepAsPart.
            Item = Parts[0];
            if (Take(list, ref pos, Is<DESC>, false))
                Descending = true;
            else
                Take(list, ref pos, Is<ASC>, false);
            return true;
        }

        public override string ToString(Utilities.Renamer renamer)
        {
            return Render(Item, renamer) + (Descending ? " DESC" : "");
        }
    }
}
