using SQL_Planner.Interfaces;

namespace SQL_Planner.SQL_Token_Types.Literals
{
    /// <summary>
    /// A literal held between an opening and a closing delimiter; the four delimited literal
    /// tokens differ only in their delimiters.
    /// </summary>
    public abstract class DelimitedLiteral : ISQLEater, IArgument, IValue
    {
        private readonly char _open;
        private readonly char _close;

        protected DelimitedLiteral(char open, char close)
        {
            _open = open;
            _close = close;
        }

        /// <summary>
        /// Length up to and including the closing delimiter; a doubled closing delimiter inside
        /// the text is part of it. Unclosed text eats nothing.
        /// </summary>
        private static int DelimitedLength(string s, char open, char close)
        {
            if (s.Length == 0 || s[0] != open)
                return 0;
            for (int i = 1; i < s.Length; i++)
            {
                if (s[i] == close)
                {
                    if (open == close && i + 1 < s.Length && s[i + 1] == close)
                    {
                        i++;
                        continue;
                    }
                    return i + 1;
                }
            }
            return 0;
        }

        public EatResult TryEat(string SQLDinner)
        {
            EatResult res = new EatResult();
            res.Eater = this;
            res.AteSomething = false;
            res.AtePortion = "";
            int length = DelimitedLength(SQLDinner, _open, _close);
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
            return AtePortion;
        }
    }
}
