/*
 * Gives the three join kinds one shared pattern that differs only in its join type string. Both
 * matching and rendering are handed to modJOIN, together with the nearest item to the left of the
 * start position.
 */
using System.Collections.Generic;
using SQL_Planner.Interfaces;
using SQL_Planner.SQL_Patterns.DatabasePatterns;

namespace SQL_Planner.SQL_Patterns
{
    /// <summary>
    /// A join in FROM: its kind, the joined table and its ON condition (modJOIN does the work).
    /// </summary>
    public abstract class JOINPattern : PatternBase, IJOIN
    {
        public CONDITIONCONTAINER JoinConditionContainer { get; set; }
        public List<CONDITION> JoinConditions { get; set; } = new List<CONDITION>();
        public TABLESPECIFIER Table { get; set; }

        protected abstract string JoinType { get; }

        protected override bool Match(List<object> list, int itsp)
        {
            return modJOIN.TryGetJoin(this, JoinType, list, LeftOf(list, itsp), itsp);
        }

        /// <summary>
        /// Fields come from the join's condition container, not from Parts. The setter passes the
        /// value to the base setter, which throws NotSupportedException.
        /// </summary>
        public override List<TABLEFIELDSPECIFIER> FieldsInvolved
        {
            get { return JoinConditionContainer.FieldsInvolved; }
            set { base.FieldsInvolved = value; }
        }

        public override string ToString(Utilities.Renamer renamer)
        {
            return modJOIN.ToString(this, renamer);
        }
    }

    public class INNERJOIN : JOINPattern
    {
        /// <summary>
        /// This is the kind string handed to modJOIN for this join; LEFTJOIN and RIGHTJOIN differ
        /// only in this value.
        /// </summary>
        protected override string JoinType { get { return "INNER"; } }
    }

    public class LEFTJOIN : JOINPattern
    {
        protected override string JoinType { get { return "LEFT"; } }
    }

    public class RIGHTJOIN : JOINPattern
    {
        protected override string JoinType { get { return "RIGHT"; } }
    }
}
