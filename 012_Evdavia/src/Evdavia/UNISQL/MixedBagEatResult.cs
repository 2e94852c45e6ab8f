using System.Collections.Generic;
using SQL_Planner.Interfaces;

namespace Evdavia.UNISQL
{
    /// <summary>
    /// Outcome of Utilities.TryEatMixedBag: one entry in MatchParts per group of the bag (null
    /// where an optional group did not match), the tokens consumed and the tokens left.
    /// </summary>
    public class MixedBagEatResult
    {
        public bool IsMatch { get; set; }
        public List<ISQLEater> Remaining { get; set; }
        public List<ISQLEater> Consumed { get; } = new List<ISQLEater>();
        public List<object> MatchParts { get; } = new List<object>();
    }
}
