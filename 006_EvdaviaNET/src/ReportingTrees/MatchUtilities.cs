/*
 * Tests strings against rule text in two ways. IsSimpleMatch is a wildcard match: it builds an
 * anchored regular expression from the rule. IsGTE and IsLTE are per-position bounds that need
 * equal lengths; they compare each run of rule digits as a whole number and each letter by its
 * character code. The private helpers sort characters into digits, letters and others, and check
 * whether a digit run parses. All members are static and share no state.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text.RegularExpressions;

namespace Evdavia.NET.ReportingTrees
{
    internal class MatchUtilities
    {
        /// <summary>
        /// Only a single '*' that is the rule's last character acts as a wildcard; any other '*' is
        /// escaped and must appear literally.
        /// </summary>
        private const string WILDCARDCHAR = "*";

        /// <summary>
        /// Example: rule "AB?*" becomes "^AB..*$", which matches "ABC" and "ABCDE" but not "AB".
        /// Matching is case-sensitive.
        /// </summary>
        public static bool IsSimpleMatch(string stringToCheck, string matchRuleString)
        {
            // Checks whether or not the given string matches the given match rule 
            bool retVal = false;

            if (string.IsNullOrEmpty(stringToCheck)) { return false; }
            if (string.IsNullOrEmpty(matchRuleString)) { return false; }
            // Without '*', each rule character, including '?', consumes exactly one input
            // character, so a rule shorter than the input can never match.
            if (matchRuleString.Length < stringToCheck.Length && !matchRuleString.Contains(WILDCARDCHAR)) { return false; }

            #region escape all the metachars except ? and *
            if (!string.IsNullOrEmpty(matchRuleString))
            {
                bool wildCardEndLast = false;

                //find last and only * at end
                if (matchRuleString.EndsWith("*"))
                {
                    // The flag is set only when the first '*' is also the last character, so in
                    // "A*B*" both stars stay literal and match only the text "A*B*".
                    int firstIndex = matchRuleString.IndexOf('*');
                    if (firstIndex == matchRuleString.Length - 1)
                    {
                        wildCardEndLast = true;
                    }
                }


                // This collects each distinct non-alphanumeric character, and each one in the rule
                // is passed through Regex.Escape. Example: "A.B" becomes "A\.B". '?' is left out
                // because it is turned into '.' below.
                List<char> toEscape = new List<char>();
                foreach (char c in matchRuleString)
                {
                    if (!char.IsLetterOrDigit(c) && c != '?')
                    {
                        // The trailing wildcard star is left off the escape list so that it
                        // survives for the ".*" replacement below.
                        if (!(wildCardEndLast && c == '*'))
                        {
                            if (!toEscape.Contains(c))
                            {
                                toEscape.Add(c);
                            }
                        }
                    }
                }


                string escapedRule = "";
                foreach (char c in matchRuleString)
                {

                    escapedRule += toEscape.Contains(c) ? Regex.Escape(c.ToString()) : c.ToString();
                }
                matchRuleString = escapedRule;
                // '?' is swapped only after escaping, so the '.' it becomes stays a regex wildcard
                // instead of being escaped to a literal dot.
                matchRuleString = matchRuleString.Replace("?", ".");


                if (wildCardEndLast)
                {
                    matchRuleString = matchRuleString.Replace("*", ".*");
                }
            }
            #endregion

            // Anchoring makes the pattern cover the whole input; without it, rule "AB" would also
            // match "XABY".
            matchRuleString = "^" + matchRuleString + "$";

            //perform the match!
            if (Regex.Match(stringToCheck, matchRuleString).Success)
            {
                retVal = true;
            }
            return retVal;

        }



        /// <summary>
        /// True only for the ASCII digits '0' to '9', compared by character code.
        /// </summary>
        private static bool IsNumericChar(char toCheck)
        {
            bool success = false;
            if (Convert.ToInt16(toCheck) >= Convert.ToInt16("0".ToCharArray()[0]) && Convert.ToInt16(toCheck) <= Convert.ToInt16("9".ToCharArray()[0]))
            {
                success = true;
            }

            return success;

        }


        /// <summary>
        /// Applied to the input's digit run. Text with letters in it, or too many digits for a
        /// long, fails to parse.
        /// </summary>
        private static bool IsNumeric(string toCheck)
        {
            long num;
            return long.TryParse(toCheck, out num);
        }


        /// <summary>
        /// True for ASCII upper-case letters, lower-case letters and digits. Since &amp;&amp; binds
        /// tighter than ||, the expression is the union of these three ranges.
        /// </summary>
        private static bool IsComparableChar(char toCheck)
        {
            bool success = false;
            if ((Convert.ToInt16(toCheck) >= Convert.ToInt16("A".ToCharArray()[0]) && Convert.ToInt16(toCheck) <= Convert.ToInt16("Z".ToCharArray()[0])) || (Convert.ToInt16(toCheck) >= Convert.ToInt16("a".ToCharArray()[0])) && Convert.ToInt16(toCheck) <= Convert.ToInt16("z".ToCharArray()[0]) || (Convert.ToInt16(toCheck) >= Convert.ToInt16("0".ToCharArray()[0])) && Convert.ToInt16(toCheck) <= Convert.ToInt16("9".ToCharArray()[0]))
            {
                success = true;
            }
            return success;
        }


        /// <summary>
        /// Walks both strings position by position, and each position is judged on its own, not
        /// lexicographically. A '?' in the rule accepts any ASCII letter or digit. Same-case
        /// letters need an input code at least as high as the rule's. Any other input character
        /// must equal the rule character. Both arguments must be non-null.
        /// </summary>
        public static bool IsGTE(string stringToCheck, string matchRuleString)
        {
            //Rule is >Rule. Checks whether the given string is greater than or equal to the string given in the GTE rule

            bool retVal = false;
            string temp = matchRuleString;

            temp = temp.Replace("&", "?");

            // Different lengths give false, so rule "100" never accepts "1000".
            if (stringToCheck.Length == matchRuleString.Length)
            {
                retVal = true;
                for (int i = 0; i < stringToCheck.Length; i++)
                {
                    // Digit runs are found from the rule, not the input. Rule "A100" against input
                    // "A205" reads "100" and "205" and accepts, since 205 >= 100. Input "A099"
                    // gives 99 < 100 and fails.
                    if (IsNumericChar(matchRuleString[i]))
                    {
                        bool isGTE = false;

                        //in a string "1036" for example we want to return true only if the first number matches it fails to do so on 1002
                        string num = matchRuleString[i] + "";
                        string numToMatch = stringToCheck[i] + "";
                        // Advances i to the last digit of the run, so the loop's own increment
                        // resumes right after it.
                        while (i < stringToCheck.Length - 1 && IsNumericChar(matchRuleString[i + 1]))
                        {
                            num += matchRuleString[i + 1];
                            numToMatch += stringToCheck[i + 1];

                            i++;
                        }

                        // An input run that does not parse, such as "2x5", leaves isGTE false. A
                        // rule run too long for a long parses as 0 and so sets no bound.
                        if (IsNumeric(numToMatch))
                        {
                            long toCheck = 0;
                            long toMatch = 0;

                            long.TryParse(numToMatch, out toCheck);
                            long.TryParse(num, out toMatch);
                            isGTE = toCheck >= toMatch;
                        }
                        retVal = isGTE;

                        if (retVal)
                        {
                            continue;
                        }
                        else break;

                    }

                    // Reached only when the rule character is not a digit. This block always
                    // either continues or breaks, so the equality test below sees only input
                    // characters that are not ASCII letters or digits.
                    if (IsComparableChar(stringToCheck[i]))
                    {
                        // A '?' facing punctuation skips this block, reaches the equality test and
                        // fails there.
                        if (matchRuleString[i] == "?".ToCharArray()[0])
                        {
                            continue;
                        }

                        if (IsComparableChar(stringToCheck[i]))
                        {
                            // Passes only when both characters are the same case and the input's
                            // code is at least the rule's. Rule 'B' against input 'c' fails
                            // because the cases differ.
                            if ((
                                    /* upper letter check number comparison should work as-is*/
                                    (Convert.ToInt16(stringToCheck[i]) >= Convert.ToInt16("A".ToCharArray()[0]) && Convert.ToInt16(stringToCheck[i]) <= Convert.ToInt16("Z".ToCharArray()[0]) && Convert.ToInt16(matchRuleString[i]) >= Convert.ToInt16("A".ToCharArray()[0]) && Convert.ToInt16(matchRuleString[i]) <= Convert.ToInt16("Z".ToCharArray()[0])
                                                    && Convert.ToInt16(stringToCheck[i]) >= Convert.ToInt16(matchRuleString[i]))



                                    /* lower letter check number comparison should work as-is*/
                                  || ((Convert.ToInt16(stringToCheck[i]) >= Convert.ToInt16("a".ToCharArray()[0])) && Convert.ToInt16(stringToCheck[i]) <= Convert.ToInt16("z".ToCharArray()[0]) && Convert.ToInt16(matchRuleString[i]) >= Convert.ToInt16("a".ToCharArray()[0])) && Convert.ToInt16(matchRuleString[i]) <= Convert.ToInt16("z".ToCharArray()[0])
                                    && Convert.ToInt16(stringToCheck[i]) >= Convert.ToInt16(matchRuleString[i])


                                    /* digit comparison */
                                  || ((Convert.ToInt16(stringToCheck[i]) >= Convert.ToInt16("0".ToCharArray()[0])) && Convert.ToInt16(stringToCheck[i]) <= Convert.ToInt16("9".ToCharArray()[0])) && Convert.ToInt16(matchRuleString[i]) >= Convert.ToInt16("0".ToCharArray()[0]) && Convert.ToInt16(matchRuleString[i]) <= Convert.ToInt16("9".ToCharArray()[0])
                                    && Convert.ToInt16(stringToCheck[i]) >= Convert.ToInt16(matchRuleString[i])
                                ))
                            {
                                continue;
                            }
                            else
                            {
                                retVal = false;
                                break;
                            }
                        }
                        else
                        {
                            retVal = false;
                            break;
                        }

                    }

                    // Example: a '-' in the input needs a '-' at the same position in the rule.
                    if (stringToCheck[i] != matchRuleString[i])
                    {
                        retVal = false;
                        break;
                    }
                }
            }
            return retVal;
        }

        /// <summary>
        /// Mirrors IsGTE with each comparison reversed. Rule "Z9-50" accepts input "M5-49": 'M'
        /// &lt;= 'Z', 5 &lt;= 9, '-' equals '-', and 49 &lt;= 50.
        /// </summary>
        public static bool IsLTE(string stringToCheck, string matchRuleString)
        {
            //Rule is <Rule. Checks whether the given string is less than or equal to the string given in the LTE rule
            bool retVal = false;
            string temp = matchRuleString;

            temp = temp.Replace("&", "?");

            if (stringToCheck.Length == matchRuleString.Length)
            {
                retVal = true;
                for (int i = 0; i < stringToCheck.Length; i++)
                {
                    if (IsNumericChar(matchRuleString[i]))
                    {
                        bool isLTE = false;

                        //in a string "1036" for example we want to return true only if the first number matches it fails to do so on 1002
                        string num = matchRuleString[i] + "";
                        string numToMatch = stringToCheck[i] + "";
                        // Reading the whole run matters. Against rule "1036", input "0999" passes
                        // because 999 <= 1036, although comparing digit by digit would reject its
                        // 9 against the 3.
                        while (i < stringToCheck.Length - 1 && IsNumericChar(matchRuleString[i + 1]))
                        {
                            num += matchRuleString[i + 1];
                            numToMatch += stringToCheck[i + 1];

                            i++;
                        }

                        // An input run that does not parse leaves isLTE false. A rule run too long
                        // for a long parses as 0, so only input runs that parse to 0 or below
                        // pass.
                        if (IsNumeric(numToMatch))
                        {
                            long toCheck = 0;
                            long toMatch = 0;

                            long.TryParse(numToMatch, out toCheck);
                            long.TryParse(num, out toMatch);
                            isLTE = toCheck <= toMatch;
                        }
                        retVal = isLTE;

                        if (retVal)
                        {
                            continue;
                        }
                        else break;

                    }

                    if (IsComparableChar(stringToCheck[i]))
                    {
                        if (matchRuleString[i] == "?".ToCharArray()[0])
                        {
                            continue;
                        }

                        if (IsComparableChar(stringToCheck[i]))
                        {
                            // Same-case letters need an input code at or below the rule's. Input
                            // 'a' against rule 'Z' fails because the cases differ.
                            if ((
                                    /* upper letter check number comparison should work as-is*/
                                    (Convert.ToInt16(stringToCheck[i]) >= Convert.ToInt16("A".ToCharArray()[0]) && Convert.ToInt16(stringToCheck[i]) <= Convert.ToInt16("Z".ToCharArray()[0]) && Convert.ToInt16(matchRuleString[i]) >= Convert.ToInt16("A".ToCharArray()[0]) && Convert.ToInt16(matchRuleString[i]) <= Convert.ToInt16("Z".ToCharArray()[0])
                                                    && Convert.ToInt16(stringToCheck[i]) <= Convert.ToInt16(matchRuleString[i]))



                                    /* lower letter check number comparison should work as-is*/
                                  || ((Convert.ToInt16(stringToCheck[i]) >= Convert.ToInt16("a".ToCharArray()[0])) && Convert.ToInt16(stringToCheck[i]) <= Convert.ToInt16("z".ToCharArray()[0]) && Convert.ToInt16(matchRuleString[i]) >= Convert.ToInt16("a".ToCharArray()[0])) && Convert.ToInt16(matchRuleString[i]) <= Convert.ToInt16("z".ToCharArray()[0])
                                    && Convert.ToInt16(stringToCheck[i]) <= Convert.ToInt16(matchRuleString[i])


                                    /* digit comparison */
                                  || ((Convert.ToInt16(stringToCheck[i]) >= Convert.ToInt16("0".ToCharArray()[0])) && Convert.ToInt16(stringToCheck[i]) <= Convert.ToInt16("9".ToCharArray()[0])) && Convert.ToInt16(matchRuleString[i]) >= Convert.ToInt16("0".ToCharArray()[0]) && Convert.ToInt16(matchRuleString[i]) <= Convert.ToInt16("9".ToCharArray()[0])
                                    && Convert.ToInt16(stringToCheck[i]) <= Convert.ToInt16(matchRuleString[i])
                                ))
                            {
                                continue;
                            }
                            else
                            {
                                retVal = false;
                                break;
                            }
                        }
                        else
                        {
                            retVal = false;
                            break;
                        }

                    }

                    if (stringToCheck[i] != matchRuleString[i])
                    {
                        retVal = false;
                        break;
                    }
                }
            }

            return retVal;
        }
    }
}
