/*
 * Contract for patterns built from tokens. TryEat matches a list of token eaters, TryEatMixed
 * works on a mixed list given a left neighbour and a start position, and FieldsInvolved reports
 * table fields.
 */
namespace SQL_Planner.Interfaces
{

    public interface ISQLPatternEater
    {
        System.Collections.Generic.List<ISQLEater> AtePortion { get; set; }

        PatternEatResult TryEat(System.Collections.Generic.List<ISQLEater> sqlParts);
        System.Collections.Generic.List<object> TryEatMixed(System.Collections.Generic.List<object> tokensOrPatterns, object leftNeighbour, int startFromTokenPos);
        System.Collections.Generic.List<SQL_Planner.SQL_Patterns.DatabasePatterns.TABLEFIELDSPECIFIER> FieldsInvolved { get; set; }


    }
}
