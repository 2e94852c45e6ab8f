/*
 * Recognizes the WHERE keyword at the start of SQL text; the helper
 * Utilities.IsBeginMatchAndFollowedByWhiteSpace decides the match, and the latest result is kept
 * in the fields behind AteResult and AtePortion.
 */
namespace SQL_Planner
{
    using SQL_Planner;
    using ADODB;
    using System.Data.SqlClient;
    using System.Windows.Forms;
    using SQL_Planner.Interfaces;
    using SQL_Planner.SQL_Token_Types;
    using SQL_Planner.SQL_Token_Types.Keywords;
    using SQL_Planner.SQL_Patterns;
    using SQL_Planner.SQL_Patterns.DatabasePatterns;

	/// <summary>
	/// Marked as a keyword through IKeyword, alongside the eater contract.
	/// </summary>
	internal class WHERE : ISQLEater, IKeyword
    {
        private EatResult _eResult;

        private string _atePortion;

        public EatResult TryEat(string SQLDinner)
        {
            EatResult eResult = new EatResult();
            eResult.Eater = this;
            eResult.AteSomething = false;
            eResult.AtePortion = "";

            if (Utilities.IsBeginMatchAndFollowedByWhiteSpace("WHERE", SQLDinner))
            {
                eResult.AteSomething = true;
                // Five is the length of WHERE; the portion keeps the input's casing, so where x =
                // 1 yields where.
                eResult.AtePortion = SQLDinner.Substring(0, 5);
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
