/*
 * Chooses the rule class for a match rule string by the first keyword found, case-insensitively
 * and only when the keyword is surrounded by spaces. " TO " gives a range rule, then " AND ", then
 * " OR ", and a string with no inner spaces gives a simple rule. Null, empty or any other string
 * containing spaces yields null.
 */
using System;
using System.Linq;

namespace Evdavia.NET.ReportingTrees
{
    class MatchRuleFactory
    {
        public static IMatchRule GetMatchRule(string matchRuleString)
        {
            IMatchRule retVal = null;
            if (string.IsNullOrEmpty(matchRuleString))
            {
                retVal = null;
            }
            else if (matchRuleString.IndexOf(" TO ", StringComparison.InvariantCultureIgnoreCase) != -1)
            {
                RangeMatchRule rMatchRule = new RangeMatchRule();
                rMatchRule.MatchRuleString = matchRuleString;
                retVal = rMatchRule;
            }
            else if (matchRuleString.IndexOf(" AND ", StringComparison.InvariantCultureIgnoreCase) != -1)
            {
                ANDMatchRule aMatchRule = new ANDMatchRule();
                aMatchRule.MatchRuleString = matchRuleString;
                retVal = aMatchRule;
            }
            else if (matchRuleString.IndexOf(" OR ", StringComparison.InvariantCultureIgnoreCase) != -1)
            {
                ORMatchRule oMatchRule = new ORMatchRule();
                oMatchRule.MatchRuleString = matchRuleString;
                retVal = oMatchRule;
            }
            else if (!matchRuleString.Trim().Contains(" "))
            {
                SimpleMatchRule sMatchRule = new SimpleMatchRule();
                sMatchRule.MatchRuleString = matchRuleString;
                retVal = sMatchRule;
            }
            return retVal;
        }
    }
}
