using System.Collections.Generic;
using SQL_Planner.Interfaces;

namespace SQL_Planner.SELECTStatement
{
    /// <summary>
    /// The ORDER BY clause: its items in order.
    /// </summary>
    public class ORDERBYClause : ItemListClause
    {
        public ORDERBYClause(List<ISQLPatternEater> parts) : base("ORDER BY", parts)
        {
        }
    }
}
