/*
 * Matches a string against MatchRuleString by handing the whole check to
 * MatchUtilities.IsSimpleMatch.
 */
namespace Evdavia.NET.ReportingTrees
{
    internal class SimpleMatchRule : IMatchRule
    {
        public string MatchRuleString { get; set; }

        public bool IsMatch(string stringToCheck)
        {
            return MatchUtilities.IsSimpleMatch(stringToCheck, MatchRuleString);
        }
    }
}
