using System;
using System.Collections.Generic;
using SQL_Planner.Interfaces;
using SQL_Planner.SQL_Patterns.DatabasePatterns;
using SQL_Planner.SQL_Token_Types.Keywords;
using SQL_Planner.SQL_Token_Types.Unknown;

namespace SQL_Planner.SQL_Patterns
{
    /// <summary>
    /// What the patterns that PatternParser.Refine builds have in common: TryEatMixed looks at the
    /// mixed list of tokens and patterns from a position, and on a match records every item it
    /// took (white space too) in ConsumedParts and the meaningful ones in Parts.
    /// </summary>
    public abstract class PatternBase : ISQLPatternEater
    {
        public List<ISQLEater> AtePortion { get; set; }
        public List<object> ConsumedParts { get; set; } = new List<object>();
        public List<object> Parts { get; set; } = new List<object>();

        /// <summary>
        /// Matches from itsp; on success fills ConsumedParts and Parts and returns true.
        /// </summary>
        protected abstract bool Match(List<object> tokensOrPatterns, int itsp);

        public abstract string ToString(Utilities.Renamer renamer);

        public override string ToString()
        {
            return ToString(null);
        }

        public List<object> TryEatMixed(List<object> tokensOrPatterns, object leftNeighbour, int itsp)
        {
            ConsumedParts = new List<object>();
            Parts = new List<object>();
            if (!Match(tokensOrPatterns, itsp))
            {
                ConsumedParts.Clear();
                Parts.Clear();
            }
            return ConsumedParts;
        }

        public PatternEatResult TryEat(List<ISQLEater> sqlParts)
        {
            PatternEatResult result = new PatternEatResult();
            result.PatternEater = this;
            result.OriginalBeforEat = Utilities.CopyListOfSQLEaters(sqlParts);
            List<object> eaten = TryEatMixed(new List<object>(sqlParts), null, 0);
            result.AteSomething = eaten.Count > 0;
            result.AtePortion = new List<ISQLEater>();
            foreach (object o in eaten)
            {
                if (o is ISQLEater)
                    result.AtePortion.Add((ISQLEater)o);
            }
            result.Remaining = Utilities.CopyListOfSQLEaters(sqlParts, eaten.Count);
            AtePortion = result.AtePortion;
            return result;
        }

        /// <summary>
        /// The table fields of every part that is itself a pattern.
        /// </summary>
        public virtual List<TABLEFIELDSPECIFIER> FieldsInvolved
        {
            get
            {
                List<TABLEFIELDSPECIFIER> fields = new List<TABLEFIELDSPECIFIER>();
                foreach (object part in Parts)
                {
                    if (part is ISQLPatternEater)
                        fields.AddRange(((ISQLPatternEater)part).FieldsInvolved);
                }
                return fields;
            }
            set { throw new NotSupportedException(); }
        }

        /// <summary>
        /// The item at pos after any white space, or null at the end; pos is left on it.
        /// </summary>
        protected static object Peek(List<object> list, ref int pos)
        {
            while (pos < list.Count && list[pos] is WhiteSpaceSequence)
                pos++;
            return pos < list.Count ? list[pos] : null;
        }

        /// <summary>
        /// Consumes the white space and then the item at pos when it satisfies test.
        /// </summary>
        protected bool Take(List<object> list, ref int pos, Func<object, bool> test, bool keepAsPart = true)
        {
            int p = pos;
            object o = Peek(list, ref p);
            if (o == null || !test(o))
                return false;
            for (int i = pos; i <= p; i++)
                ConsumedParts.Add(list[i]);
            if (keepAsPart)
                Parts.Add(o);
            pos = p + 1;
            return true;
        }

        /// <summary>
        /// The first non-white-space item before pos, or null.
        /// </summary>
        protected static object LeftOf(List<object> list, int pos)
        {
            for (int i = pos - 1; i >= 0; i--)
            {
                if (!(list[i] is WhiteSpaceSequence))
                    return list[i];
            }
            return null;
        }

        /// <summary>
        /// Whether the nearest clause keyword before pos is SELECT.
        /// </summary>
        protected static bool InSELECTList(List<object> list, int pos)
        {
            for (int i = pos - 1; i >= 0; i--)
            {
                object o = list[i];
                if (o is SELECT)
                    return true;
                if (o is FROM || o is WHERE || o is GROUP || o is HAVING || o is ORDER)
                    return false;
            }
            return false;
        }

        /// <summary>
        /// A value that may stand as an operand or function argument.
        /// </summary>
        protected static bool IsOperand(object o)
        {
            return o is IArgument || o is IValue || o is IOperand || o is UNKOWNWord
                || o is Evdavia.UNISQL.SQL_Token_Types.Database.STAR
                || o is Evdavia.UNISQL.Interfaces.IDataType;
        }

        protected static bool Is<T>(object o)
        {
            return o is T;
        }

        protected static string Render(object part, Utilities.Renamer renamer)
        {
            return Utilities.GetCorrectToString(part, renamer);
        }
    }
}
