/*
 * Recognises the IN keyword at the start of SQL text and keeps the latest outcome in AtePortion
 * and AteResult.
 */
namespace SQL_Planner.SQL_Token_Types.Keywords
{
	/// <summary>
	/// There is no ToString override, so the token prints as its full type name,
	/// SQL_Planner.SQL_Token_Types.Keywords.IN, rather than as "IN".
	/// </summary>
	internal class IN : SQL_Planner.Interfaces.ISQLEater, SQL_Planner.Interfaces.IKeyword
	{

		public EatResult TryEat(string SQLDinner)
		{
			EatResult res = new EatResult();

			res.Eater = this;
			res.AteSomething = false;
			res.AtePortion = "";

			if (Utilities.IsBeginMatchAndFollowedByWhiteSpace("IN", (SQLDinner)))
			{
				res.AteSomething = true;
				// Eats two characters. For example, "in (1,2)" gives "in".
				res.AtePortion = SQLDinner.Substring(0, "IN".Length);
			}

			this.AtePortion = res.AtePortion;
			this.AteResult = res;
			return res;
		}

		#region ISQLEater Members

		private EatResult mvarAteResult;
		public EatResult AteResult
		{
			get
			{
				return mvarAteResult;
			}
			set
			{
				mvarAteResult = value;
			}
		}

		private string mvarAtePortion;
		public string AtePortion
		{
			get
			{
				return mvarAtePortion;
			}
			set
			{
				mvarAtePortion = value;
			}
		}

		#endregion
	}

}
