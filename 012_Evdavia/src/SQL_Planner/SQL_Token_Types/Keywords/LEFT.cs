/*
 * Recognises the LEFT keyword at the start of the text when the shared Utilities test accepts it.
 * The attempt is stored on the instance as well as returned, so the scanner can read it back
 * through AteResult after the call.
 */
using SQL_Planner.Interfaces;
using SQL_Planner;

namespace SQL_Planner.SQL_Token_Types.Keywords
{
    class LEFT : ISQLEater, IKeyword
    {
        EatResult _AteResult;
        public EatResult TryEat(string SQLDinner)
        {
            EatResult r = new EatResult();
            r.Eater = this;
            r.AteSomething = false;
            r.AtePortion = "";
            if (Utilities.IsBeginMatchAndFollowedByWhiteSpace("LEFT", SQLDinner) == true)
            {
                r.AteSomething = true;
                // Eats exactly four characters, keeping the casing of the input; anything after
                // them, including whitespace, stays in the text for the next eater.
                r.AtePortion = SQLDinner.Substring(0, 4);
            }

            this.AtePortion = r.AtePortion;
            this.AteResult = r;
            return (r);
        }


        public EatResult AteResult
        {
            get
            {
                return _AteResult;
            }
            set
            {
                _AteResult = value;
            }
        }

        string _AtePortion;
        public string AtePortion
        {
            get { return _AtePortion; }
            set { _AtePortion = value; }
        }
    }
}
