/*
 * Matches one operand followed by one or more operator–operand pairs. It writes them back
 * separated by spaces, with an optional alias.
 */
using System.Collections.Generic;
using SQL_Planner;
using SQL_Planner.Interfaces;
using SQL_Planner.SQL_Patterns;

namespace Evdavia.UNISQL.SQL_Patterns.ComplexPatterns
{
    /// <summary>
    /// Operands joined by arithmetic operators: a.Qty * a.Price + 1.
    /// </summary>
    public class MathExpression : PatternBase, IOperand, IArgument
    {
        public string Alias { get; set; }

        protected override bool Match(List<object> list, int itsp)
        {
            int pos = itsp;
            // A start that is not an operand fails at once, before Take is called.
            if (!IsOperand(list[itsp]) || !Take(list, ref pos, IsOperand))
                return false;
            int operators = 0;
            while (true)
            {
                int before = pos;
                // The position and the consumed count are saved so that a trailing operator can be
                // undone.
                int consumed = ConsumedParts.Count;
                if (!Take(list, ref pos, Is<Operator>))
                    break;
                if (!Take(list, ref pos, IsOperand))
                {
                    // An operator with nothing after it yet stays outside.
                    pos = before;
                    // Drops the operator's entry from Parts and ConsumedParts. For a.Qty * a.Price
                    // +, the match ends after a.Price with one operator.
                    Parts.RemoveAt(Parts.Count - 1);
                    ConsumedParts.RemoveRange(consumed, ConsumedParts.Count - consumed);
                    break;
                }
                operators++;
            }
            // A lone operand is not a math expression, so zero operators fails the match.
            return operators > 0;
        }

        public override string ToString(Utilities.Renamer renamer)
        {
            string s = "";
            foreach (object part in Parts)
                s += (s == "" ? "" : " ") + Render(part, renamer);
            return s + (string.IsNullOrEmpty(Alias) ? "" : " AS " + Utilities.WrapSQLTableOrField(Alias));
        }
    }
}
