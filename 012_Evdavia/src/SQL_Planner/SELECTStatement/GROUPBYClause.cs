using System.Collections.Generic;
using SQL_Planner.Interfaces;

namespace SQL_Planner.SELECTStatement
{
    /// <summary>
    /// The GROUP BY clause: its items in order.
    /// </summary>
    public class GROUPBYClause : ItemListClause
    {
        public GROUPBYClause(List<ISQLPatternEater> parts) : base("GROUP BY", parts)
        {
        }
    }
}
