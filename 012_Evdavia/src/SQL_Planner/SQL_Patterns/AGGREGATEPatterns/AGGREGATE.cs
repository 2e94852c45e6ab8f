using SQL_Planner.Interfaces;

namespace SQL_Planner.SQL_Patterns.AGGREGATEPatterns
{
    /// <summary>
    /// An aggregate over one argument, as HAVING compares it: SUM(a.Amount).
    /// </summary>
    public class AGGREGATE : SQL_Planner.SQL_Patterns._1Arg_Functions._1ArgFunction
    {
        public IArgument Argument
        {
            get { return Arguments[0] as IArgument; }
        }

        protected override bool IsFunction(object token)
        {
            return token is IAggregateFunc;
        }
    }
}
