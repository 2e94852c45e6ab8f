/*
 * Decides whether an account number falls inside a range written as "FROM TO TO", e.g. "100-2?0 TO
 * 199-2?9". IsMatch splits MatchRuleString on " TO " (ignoring case) into two bounds. IsRangeMatch
 * then cuts the account and both bounds into segments with GetSegments. Each bound segment pair is
 * checked against the account segment at the same position by IsSegmentRangeMatch. MatchRuleString
 * must be set, and must contain the separator, before IsMatch is called.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;

namespace Evdavia.NET.ReportingTrees
{
    internal class RangeMatchRule : IMatchRule
    {
        private string LHS 
        { 
            get 
            {
                // Takes the text before the first " TO "; a rule without the separator yields the
                // whole string.
                string returnStr = System.Text.RegularExpressions.Regex.Split(MatchRuleString, " TO ", 
                                                        System.Text.RegularExpressions.RegexOptions.IgnoreCase)[0];
                if (!string.IsNullOrEmpty(returnStr))
                {
                    returnStr = returnStr.Trim();
                }
                return returnStr;
            } 
        }

        private string RHS
        {
            get
            {
                // Index 1 exists only if MatchRuleString contains " TO "; any text after a second
                // separator is not part of the upper bound.
                string returnStr = System.Text.RegularExpressions.Regex.Split(MatchRuleString, " TO ", 
                                                        System.Text.RegularExpressions.RegexOptions.IgnoreCase)[1];

                if (!string.IsNullOrEmpty(returnStr))
                {
                    returnStr = returnStr.Trim();
                }
                return returnStr;
            }
        }

        public string MatchRuleString { get; set; }
         
        public bool IsMatch(string stringToCheck)
        {
            return IsRangeMatch(stringToCheck, this.LHS, this.RHS);
        }

        /// <summary>
        /// Letters, digits and '?' build a segment, and every other character ends one, so "10--20"
        /// gives "10", "", "20"; the empty middle segment later fails IsSegmentRangeMatch. A
        /// trailing separator adds no empty segment, and null or empty input gives an empty list.
        /// </summary>
        private List<string> GetSegments(string accountNumber)
        {
            List<string> segments = new List<string>();
            StringBuilder sb = new StringBuilder();
            
            if(!string.IsNullOrEmpty(accountNumber))
            {
                for (int i = 0 ; i <= accountNumber.Length - 1 ; i++)
                {
                    if (char.IsLetterOrDigit(accountNumber[i]) || (accountNumber[i] == ("?")[0]))
                    {
                        sb.Append(accountNumber, i, 1);
                    }
                    else
                    {
                        segments.Add(sb.ToString());
                        sb.Length = 0;
                    }
                }
                if (sb.Length > 0)
                {
                    segments.Add(sb.ToString());
                }
            }
            return segments;
        }

        private bool IsRangeMatch(string accountNumber, string rangeFrom, string rangeTo)
        {
            if(string.IsNullOrEmpty(accountNumber) 
                || string.IsNullOrEmpty(rangeFrom) 
                || string.IsNullOrEmpty(rangeTo))
            {
                return false;
            }

            bool blnIsMatch = false;
            List<string> AccountSegments = GetSegments(accountNumber);
            List<string> FromSegments = GetSegments(rangeFrom);
            List<string> ToSegments = GetSegments(rangeTo);

            // Both bounds need the same number of segments so they can be paired position by
            // position.
            if(FromSegments.Count != ToSegments.Count) 
            {
                return false;
            }
            
            // Note: Account segmnet list can contain more segments than the ruleset as can be seen with Expense DEPT
            if(AccountSegments.Count < FromSegments.Count)
            {
                return false;
            }
            
            blnIsMatch = true;
            // Only as many account segments as the bounds have are checked, so with "100-200 TO
            // 199-299" the account "150-250-900" matches and its third segment is ignored.
            for(int i = 0 ; i <= ( FromSegments.Count - 1 ) ; i++)
            {
                blnIsMatch = blnIsMatch && IsSegmentRangeMatch(AccountSegments[i], FromSegments[i], ToSegments[i]);

                if (!blnIsMatch)
                {
                    return blnIsMatch;
                }

            }
            return blnIsMatch;
        }

        /// <summary>
        /// Equal lengths make the ordinal string comparison work character by character. Case is
        /// ignored through ToUpper. A '?' in the lower bound becomes '0' and in the upper bound
        /// becomes 'Z', which widens the range. Example: "1??" TO "1??" becomes "100" to "1ZZ", so
        /// "150" matches while "200" fails the upper test.
        /// </summary>
        private bool IsSegmentRangeMatch(string accountSegment, string fromSegment, string toSegment)
        {
            if(string.IsNullOrEmpty(accountSegment) || 
                    string.IsNullOrEmpty(fromSegment) || 
                    string.IsNullOrEmpty(toSegment))
            {
                return false;
            }

            if(fromSegment.Length != toSegment.Length)
            {
                return false;
            }
            if(accountSegment.Length != fromSegment.Length)
            {
                return false;
            }

            if(string.CompareOrdinal(accountSegment.ToUpper(), fromSegment.Replace("?", "0").ToUpper()) >= 0)
            {
                return string.CompareOrdinal(accountSegment.ToUpper(), 
                    toSegment.Replace("?", "Z").Replace("&","Z").ToUpper()) <= 0;
            }
            
            return false;
            
        }
    }
}
