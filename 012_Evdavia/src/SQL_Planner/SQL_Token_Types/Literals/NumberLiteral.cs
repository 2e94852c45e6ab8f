/*
 * Measures a leading unsigned number in the remaining SQL and returns it as a value token. Its
 * text is exactly the characters counted by NumberLength, and the result is mirrored into the two
 * properties.
 */
using SQL_Planner;
using SQL_Planner.Interfaces;

namespace SQL_Planner.SQL_Token_Types.Literals
{
    /// <summary>
    /// A whole or decimal number.
    /// </summary>
    public class NumberLiteral : ISQLEater, IArgument, IValue
    {
        /// <summary>
        /// Counts leading digits and at most one point, and a point counts only when it sits
        /// between digits. For example, "12.5 " gives 4, "12." gives 2 and "1.2.3" gives 3. ".5"
        /// and "-3" give 0, because a point may not come first and signs are not read. char.IsDigit
        /// also accepts Unicode decimal digits from other scripts.
        /// </summary>
        private static int NumberLength(string s)
        {
            int i = 0;
            bool point = false;
            while (i < s.Length && (char.IsDigit(s[i]) || (s[i] == '.' && !point && i > 0 && i + 1 < s.Length && char.IsDigit(s[i + 1]))))
            {
                if (s[i] == '.')
                    point = true;
                i++;
            }
            return i;
        }

        public EatResult TryEat(string SQLDinner)
        {
            EatResult res = new EatResult();
            res.Eater = this;
            res.AteSomething = false;
            res.AtePortion = "";
            // A length of 0 means the input does not start with a digit, so nothing is eaten.
            int length = NumberLength(SQLDinner);
            if (length > 0)
            {
                res.AteSomething = true;
                res.AtePortion = SQLDinner.Substring(0, length);
            }
            AtePortion = res.AtePortion;
            AteResult = res;
            return res;
        }

        private EatResult _eResult;
        public EatResult AteResult
        {
            get { return _eResult; }
            set { _eResult = value; }
        }

        private string _atePortion;
        public string AtePortion
        {
            get { return _atePortion; }
            set { _atePortion = value; }
        }

        public override string ToString()
        {
            // The eaten text: empty after a failed attempt, and null before TryEat has ever run.
            return AtePortion;
        }
    }
}
