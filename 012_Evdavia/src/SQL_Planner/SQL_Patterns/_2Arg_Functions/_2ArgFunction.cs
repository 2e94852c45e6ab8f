using SQL_Planner.Interfaces;

namespace SQL_Planner.SQL_Patterns._2Arg_Functions
{
    /// <summary>
    /// A function of two arguments: ISNULL(x, y), DATEPART(yy, d), ...
    /// </summary>
    public class _2ArgFunction : FunctionPattern
    {
        protected override int ArgumentCount { get { return 2; } }

        protected override bool IsFunction(object token)
        {
            return token is IFunction2Arg;
        }
    }
}
