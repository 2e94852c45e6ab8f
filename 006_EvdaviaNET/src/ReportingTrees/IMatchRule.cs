/*
 * Declares a rule held as text, plus a test of whether a string matches that rule.
 */
namespace Evdavia.NET.ReportingTrees
{
    public interface IMatchRule
    {
        string MatchRuleString { get; set; }

        bool IsMatch(string stringToCheck);
    }
}
