using System.Collections.Generic;
using SQL_Planner.Interfaces;

namespace SQL_Planner.SQL_Patterns
{
    /// <summary>
    /// One comparison: LHS comparator RHS, as in a.Code = b.Code or a.Kind IN ('A', 'B').
    /// </summary>
    public class CONDITION : PatternBase, IConditionContainerOperand
    {
        public object LHS { get; set; }
        public Comparator Comparator { get; set; }
        public object RHS { get; set; }

        protected override bool Match(List<object> list, int itsp)
        {
            int pos = itsp;
            if (!IsOperand(list[itsp]) || !Take(list, ref pos, IsOperand))
                return false;
            if (!Take(list, ref pos, Is<Comparator>))
                return false;
            if (!Take(list, ref pos, o => IsOperand(o) || o is CommaSeparatedValueList))
                return false;
            // An operand that goes on with an operator is not complete yet.
            int next = pos;
            if (Peek(list, ref next) is Operator)
                return false;
            LHS = Parts[0];
            Comparator = (Comparator)Parts[1];
            RHS = Parts[2];
            return true;
        }

        public override string ToString(Utilities.Renamer renamer)
        {
            return Render(LHS, renamer) + " " + Comparator.ToString() + " " + Render(RHS, renamer);
        }
    }
}
