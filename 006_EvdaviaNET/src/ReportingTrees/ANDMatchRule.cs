/*
 * Match rule that accepts a string only when it satisfies both halves of a rule written as "left
 * AND right". It splits on the keyword case-insensitively and tests each half with
 * MatchUtilities.IsSimpleMatch.
 */
using System;

namespace Evdavia.NET.ReportingTrees
{
    class ANDMatchRule : IMatchRule
    {
        string LHS
        {
            get
            {
                // Each read splits the whole rule string again. For "100 and 200", LHS is "100"
                // and RHS is "200"; any text after a second AND is ignored.
                string retVal = System.Text.RegularExpressions.Regex.Split(MatchRuleString, " AND ", System.Text.RegularExpressions.RegexOptions.IgnoreCase)[0];
                if (!string.IsNullOrEmpty(retVal))
                {
                    retVal = retVal.Trim();
                }
                return retVal;
            }
        }

        string RHS
        {
            get
            {
                string retVal = System.Text.RegularExpressions.Regex.Split(MatchRuleString, " AND ", System.Text.RegularExpressions.RegexOptions.IgnoreCase)[1];
                if (!string.IsNullOrEmpty(retVal))
                {
                    retVal = retVal.Trim();
                }
                return retVal;
            }
        }

        #region IMatchRule Members

        public string MatchRuleString
        {
            get;
            set;
        }

        public bool IsMatch(string stringToCheck)
        {
            return ( MatchUtilities.IsSimpleMatch(stringToCheck, LHS) &&
                 MatchUtilities.IsSimpleMatch(stringToCheck, RHS));
        }

        #endregion
    }
}
