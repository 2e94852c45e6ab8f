/*
 * Recognizes a single period at the start of SQL text; TryEat returns a one-character match or an
 * empty non-match, and each call replaces the result held for AteResult and AtePortion.
 */
namespace SQL_Planner
{
    using SQL_Planner;
    using SQL_Planner.Interfaces;
    using System.Windows.Forms;
    using ADODB;
    using System.Data.SqlClient;
    using SQL_Planner.SQL_Token_Types;
    using SQL_Planner.SQL_Token_Types.Keywords;

	internal class Period : ISQLEater
	{
        private EatResult _eResult;

        private string _atePortion;

        public EatResult TryEat(string SQLDinner)
        {
            EatResult eResult = new EatResult();
            eResult.Eater = this;
            eResult.AteSomething = false;
            eResult.AtePortion = "";

            // Text must be non-empty, since indexing the first character of an empty string
            // throws; only the first character is examined, so .5 also matches.
            if (SQLDinner[0].ToString() == ".")
            {
                eResult.AteSomething = true;
                eResult.AtePortion = SQLDinner.Substring(0, 1);
            }

            _atePortion = eResult.AtePortion;
            _eResult = eResult;
            return eResult;
        }

        public EatResult AteResult
        {
            get { return _eResult; }
            set { _eResult = value; }
        }

        public string AtePortion
        {
            get { return _atePortion; }
            set { _atePortion = value; }
        }
	}
}
