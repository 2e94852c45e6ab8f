/*
 * Matches a function name token, then a bracketed argument list split by commas, and stores the
 * arguments in order; each subclass fixes how many arguments there are. Rendering writes SQL
 * Server forms. CAST keeps its AS type. Tokens written as CONVERT get a target type from their
 * class name. One-argument DATEPART tokens give the date part from their class name. INSTR becomes
 * CHARINDEX with its arguments swapped. Alias is appended when it is set.
 */
using System.Collections.Generic;
using Evdavia.UNISQL.Interfaces;
using SQL_Planner.Interfaces;
using SQL_Planner.SQL_Token_Types.Keywords;

namespace SQL_Planner.SQL_Patterns
{
    /// <summary>
    /// A function call: the function's name token, "(", its arguments split by commas, ")".
    /// The name token says how many arguments it takes (IFunction1Arg, IFunction2Arg, ...).
    /// </summary>
    public abstract class FunctionPattern : PatternBase, IOperand, IArgument
    {
        public string Alias { get; set; }
        public ISQLEater Function { get; set; }
        public List<object> Arguments { get; } = new List<object>();

        protected abstract bool IsFunction(object token);
        protected abstract int ArgumentCount { get; }

        protected override bool Match(List<object> list, int itsp)
        {
            // TryEatMixed resets ConsumedParts and Parts but not Arguments, so this clears values
            // left by an earlier attempt on the same instance.
            Arguments.Clear();
            if (!IsFunction(list[itsp]))
                return false;
            int pos = itsp;
            Take(list, ref pos, IsFunction);
            Function = (ISQLEater)list[itsp];
            int bracket = pos;
            // With no opening bracket, the call matches only when no arguments are expected and
            // the token renders as GETDATE.
            if (!Take(list, ref pos, Is<OpenRoundBracket>, false))
                // NOW may stand without brackets.
                return ArgumentCount == 0 && Function.ToString() == "GETDATE" && !(Peek(list, ref bracket) is OpenRoundBracket);
            for (int i = 0; i < ArgumentCount; i++)
            {
                if (i > 0 && !Take(list, ref pos, Is<Comma>, false))
                    return false;
                // Each argument may be any operand or a CONDITION. It is kept in Parts, so the
                // base FieldsInvolved also collects fields from arguments that are patterns.
                if (!Take(list, ref pos, o => IsOperand(o) || o is CONDITION))
                    return false;
                Arguments.Add(Parts[Parts.Count - 1]);
                // CAST(x AS type)
                if (Function is Evdavia.UNISQL.SQL_Token_Types.Functions.CAST)
                {
                    // For CAST, the data type after AS becomes a second entry in Arguments, and
                    // ToString reads it as args[1].
                    if (!Take(list, ref pos, Is<AS>, false) || !Take(list, ref pos, Is<IDataType>))
                        return false;
                    Arguments.Add(Parts[Parts.Count - 1]);
                }
            }
            return Take(list, ref pos, Is<CloseRoundBracket>, false);
        }

        /// <summary>
        /// The conversion that the Access-style functions stand for, as their tokens write CONVERT.
        /// </summary>
        private string ConvertTarget()
        {
            // The type is chosen from the token's class name, not from its rendered text; any
            // class name not listed falls back to NVARCHAR(4000).
            switch (Function.GetType().Name)
            {
                case "CDATE": return "DATETIME";
                case "CINT": return "INT";
                case "CLNG": case "TOLONG": return "BIGINT";
                case "CBOOL": return "BIT";
                case "TODECIMAL": return "NUMERIC(30,5)";
                default: return "NVARCHAR(4000)";
            }
        }

        public override string ToString(Utilities.Renamer renamer)
        {
            List<string> args = new List<string>();
            foreach (object arg in Arguments)
                args.Add(Render(arg, renamer));
            string name = Function.ToString();
            string call;
            if (Function is Evdavia.UNISQL.SQL_Token_Types.Functions.CAST)
                call = "CAST(" + args[0] + " AS " + args[1] + ")";
            else if (name == "CONVERT")
                call = "CONVERT(" + ConvertTarget() + ", " + string.Join(", ", args) + ")";
            else if (name == "DATEPART" && ArgumentCount == 1)
                call = "DATEPART(" + Function.GetType().Name.ToLower() + ", " + args[0] + ")";
            else if (Function is Evdavia.UNISQL.SQL_Token_Types.Functions.INSTR)
                call = "CHARINDEX(" + args[1] + ", " + args[0] + ")";
            else
                call = name + "(" + string.Join(", ", args) + ")";
            return call + (string.IsNullOrEmpty(Alias) ? "" : " AS " + Utilities.WrapSQLTableOrField(Alias));
        }
    }
}
