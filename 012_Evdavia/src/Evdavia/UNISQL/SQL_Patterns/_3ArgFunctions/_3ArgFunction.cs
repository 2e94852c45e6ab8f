using SQL_Planner.Interfaces;
using SQL_Planner.SQL_Patterns;

namespace Evdavia.UNISQL.SQL_Patterns._3ArgFunctions
{
    /// <summary>
    /// A function of three arguments: SUBSTRING(s, start, length), DATEADD(dd, n, d), ...
    /// </summary>
    public class _3ArgFunction : FunctionPattern
    {
        protected override int ArgumentCount { get { return 3; } }

        protected override bool IsFunction(object token)
        {
            return token is IFunction3Arg;
        }
    }
}
