/*
 * Recognises the BIT data type keyword at the start of SQL text and records the outcome on the
 * instance, so AtePortion and AteResult always reflect the most recent TryEat call. Size and
 * HasSize are plain stored values that TryEat neither reads nor sets.
 */
namespace Evdavia.UNISQL.SQL_Token_Types.DataTypes
{
	public class BIT : SQL_Planner.Interfaces.ISQLEater, Interfaces.IDataType
	{
		private int mvarSize;
		public int Size
		{
			get
			{
				return mvarSize;
			}
			set
			{
				mvarSize = value;
			}
		}

		private bool mvarHasSize;
		public bool HasSize
		{
			get
			{
				return mvarHasSize;
			}
			set
			{
				mvarHasSize = value;
			}
		}

		public SQL_Planner.EatResult TryEat(string SQLDinner)
		{
			SQL_Planner.EatResult res = new SQL_Planner.EatResult();

			res.Eater = this;
			res.AteSomething = false;
			res.AtePortion = "";

			// Inputs shorter than the keyword are rejected before the helper is consulted, which
			// leaves AteSomething false and AtePortion empty.
			if (SQLDinner.Length >= 3)
			{
				if (SQL_Planner.Utilities.IsBeginMatchAndFollowedByWhiteSpaceOrRoundBracketOrComma("BIT", SQLDinner))
				{
					res.AteSomething = true;
					res.AtePortion = SQLDinner.Substring(0, "BIT".Length);
				}
			}

			this.AtePortion = res.AtePortion;
			this.AteResult = res;
			return res;
		}

		public override string ToString()
		{
			return "BIT";
		}

		#region ISQLEater Members

		private SQL_Planner.EatResult mvarAteResult;
		public SQL_Planner.EatResult AteResult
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
