/*
 * Matches input against either of two wildcard rules written in MatchRuleString and split at " OR
 * ", ignoring case. IsMatch tries the left side first and tries the right side only if the left
 * fails; both sides use MatchUtilities.IsSimpleMatch.
 */
using System;
using System.Text.RegularExpressions;

namespace Evdavia.NET.ReportingTrees
{
    class ORMatchRule : IMatchRule
    {
        private string LHS
        {
            get
            {
                string retVal = Regex.Split(MatchRuleString, " OR ", RegexOptions.IgnoreCase)[0];
                if (!string.IsNullOrEmpty(retVal))
                {
                    retVal = retVal.Trim();
                }
                return retVal;
            }
        }

        private string RHS
        {
            get
            {
                // With no " OR " in the rule, the split yields one element and this index throws.
                // Any text after a second " OR " is ignored.
                string retVal = Regex.Split(MatchRuleString, " OR ", RegexOptions.IgnoreCase)[1];
                if (!string.IsNullOrEmpty(retVal))
                {
                    retVal = retVal.Trim();
                }
                return retVal;
            }
        }


        #region IMatchRule Members

        public string MatchRuleString { get; set; }

        public bool IsMatch(string stringToCheck)
        {
            if (MatchUtilities.IsSimpleMatch(stringToCheck, LHS))
            {
                return true;
            }

            return MatchUtilities.IsSimpleMatch(stringToCheck, RHS);
        }

        #endregion
    }
}
