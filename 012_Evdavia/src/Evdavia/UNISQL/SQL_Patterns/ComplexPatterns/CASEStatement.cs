/*
 * Recognises a CASE expression in the token list so it can serve as an operand or argument. It
 * writes the expression back as SQL with an optional alias.
 */
using System.Collections.Generic;
using SQL_Planner;
using SQL_Planner.Interfaces;
using SQL_Planner.SQL_Patterns;
using SQL_Planner.SQL_Token_Types.Keywords;

namespace Evdavia.UNISQL.SQL_Patterns.ComplexPatterns
{
    /// <summary>
    /// CASE [value] WHEN x THEN y ... [ELSE z] END; each WHEN holds a condition or a value.
    /// </summary>
    public class CASEStatement : PatternBase, IOperand, IArgument
    {
        public string Alias { get; set; }

        protected override bool Match(List<object> list, int itsp)
        {
            int pos = itsp;
            // The direct type check rejects a non-CASE position before Take is called.
            if (!(list[itsp] is CASE) || !Take(list, ref pos, Is<CASE>))
                return false;
            // The value after CASE is optional, so the result of this Take is ignored.
            Take(list, ref pos, IsOperand);
            int whens = 0;
            while (Take(list, ref pos, Is<WHEN>))
            {
                if (!Take(list, ref pos, o => IsOperand(o) || o is CONDITION) || !Take(list, ref pos, Is<THEN>) || !Take(list, ref pos, IsOperand))
                    return false;
                whens++;
            }
            // At least one WHEN is needed; CASE WHEN c THEN 1 ELSE 0 END counts one.
            if (whens == 0)
                return false;
            // ELSE may be left out, but an ELSE with no operand after it fails the whole match.
            if (Take(list, ref pos, Is<ELSE>) && !Take(list, ref pos, IsOperand))
                return false;
            return Take(list, ref pos, Is<END>);
        }

        public override string ToString(Utilities.Renamer renamer)
        {
            List<string> parts = new List<string>();
            foreach (object part in Parts)
                parts.Add(part is IKeyword ? ((ISQLEater)part).AtePortion.ToUpper() : Render(part, renamer));
            return string.Join(" ", parts) + (string.IsNullOrEmpty(Alias) ? "" : " AS " + Utilities.WrapSQLTableOrField(Alias));
        }
    }
}
