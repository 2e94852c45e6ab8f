/*
 * Matches the whole condition after WHERE or ON: CONDITIONs joined by boolean operators, with open
 * brackets before a condition and close brackets after one. Match walks the list as a two-state
 * loop, wanting either a condition or a close bracket or operator, and accepts only when brackets
 * balance and the next item is a keyword or the end of the list. ToString joins the parts with
 * single spaces except inside brackets.
 */
using System.Collections.Generic;
using SQL_Planner.Interfaces;
using SQL_Planner.SQL_Token_Types.Keywords;

namespace SQL_Planner.SQL_Patterns
{
    /// <summary>
    /// The whole condition of a WHERE or a JOIN's ON: conditions joined by AND/OR, with brackets.
    /// It is made only once every condition in it is whole, up to the end of the clause.
    /// </summary>
    public class CONDITIONCONTAINER : PatternBase, IConditionContainerOperand
    {
        protected override bool Match(List<object> list, int itsp)
        {
            object left = LeftOf(list, itsp);
            // Both LeftOf and the item just before must be ON or WHERE, so a container never
            // starts in the middle of a condition; at position 0 only LeftOf is checked.
            if (!(left is ON || left is WHERE) || (itsp > 0 && !(list[itsp - 1] is ON || list[itsp - 1] is WHERE)))
                return false;
            int pos = itsp;
            int depth = 0;
            // Example: ( a = b OR c = d ) AND e = f takes "(" to depth 1, a condition, OR, a
            // condition, ")" back to 0, AND and the last condition.
            bool wantCondition = true;
            while (true)
            {
                if (wantCondition)
                {
                    if (Take(list, ref pos, Is<OpenRoundBracket>))
                    {
                        depth++;
                        continue;
                    }
                    if (!Take(list, ref pos, Is<CONDITION>))
                        return false;
                    wantCondition = false;
                }
                else if (depth > 0 && Take(list, ref pos, Is<CloseRoundBracket>))
                    depth--;
                else if (Take(list, ref pos, Is<IBooleanOperator>))
                    wantCondition = true;
                else
                    break;
            }
            int next = pos;
            object after = Peek(list, ref next);
            // An unclosed bracket, or anything but a keyword or the list end after the last part,
            // means no match yet.
            return depth == 0 && (after == null || after is IKeyword);
        }

        public override string ToString(Utilities.Renamer renamer)
        {
            string s = "";
            foreach (object part in Parts)
            {
                string p = Render(part, renamer);
                // No space after "(" or before ")", giving "(a = b OR c = d) AND e = f".
                if (s != "" && !s.EndsWith("(") && p != ")")
                    s += " ";
                s += p;
            }
            return s;
        }
    }
}
