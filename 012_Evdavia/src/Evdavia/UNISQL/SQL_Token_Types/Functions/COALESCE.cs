/*
 * Recognises the opening of a COALESCE call at the start of SQL text and keeps the outcome of the
 * last TryEat call in AtePortion and AteResult.
 */
namespace Evdavia.UNISQL.SQL_Token_Types.Functions
{
	public class COALESCE : SQL_Planner.Interfaces.ISQLEater,
		SQL_Planner.Interfaces.IFunction2Arg, SQL_Planner.Interfaces.IFunction
	{
		public SQL_Planner.EatResult TryEat(string SQLDinner)
		{
			SQL_Planner.EatResult res = new SQL_Planner.EatResult();

			res.Eater = this;
			res.AteSomething = false;
			res.AtePortion = "";

			if (SQLDinner.Length >= 9)
			{
				// The check includes the opening bracket and ignores case, yet only the
				// eight-letter name is eaten. For "coalesce(a,b)" AtePortion is "coalesce", and
				// "(a,b)" is left for other eaters.
				if (string.Compare(SQLDinner.Substring(0, 9), "COALESCE(", true) == 0)
				{
					res.AteSomething = true;
					res.AtePortion = SQLDinner.Substring(0, "COALESCE".Length);
				}
			}

			this.AtePortion = res.AtePortion;
			this.AteResult = res;
			return res;
		}

		public override string ToString()
		{
			return "COALESCE";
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
