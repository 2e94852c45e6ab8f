/*
 * Describes a join pattern: a pattern eater that also exposes its joined table, its join
 * conditions with their container, and its consumed and remaining parts.
 */
namespace SQL_Planner.Interfaces
{

    public interface IJOIN : ISQLPatternEater
    {
        SQL_Planner.SQL_Patterns.CONDITIONCONTAINER JoinConditionContainer { get; set; }
        System.Collections.Generic.List<SQL_Planner.SQL_Patterns.CONDITION> JoinConditions { get; set; }
        SQL_Planner.SQL_Patterns.DatabasePatterns.TABLESPECIFIER Table { get; set; }
        System.Collections.Generic.List<object> ConsumedParts { get; set; }
        System.Collections.Generic.List<object> Parts { get; set; }
    }
}
