using SQL_Planner.Interfaces;

namespace SQL_Planner.SQL_Patterns._1Arg_Functions
{
    /// <summary>
    /// A function of one argument: UPPER(x), SUM(x), CAST(x AS type), ...
    /// </summary>
    public class _1ArgFunction : FunctionPattern
    {
        protected override int ArgumentCount { get { return 1; } }

        protected override bool IsFunction(object token)
        {
            return token is IFunction1Arg;
        }
    }
}
