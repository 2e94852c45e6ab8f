/*
 * Zero-argument function calls. It accepts any function token not marked as taking one, two or
 * three arguments, so FunctionPattern then expects "()" or a bare GETDATE.
 */
using SQL_Planner.Interfaces;

namespace SQL_Planner.SQL_Patterns._0Arg_Functions
{
    /// <summary>
    /// A function without arguments: GETDATE(), NOW().
    /// </summary>
    public class _0ArgFunction : FunctionPattern
    {
        protected override int ArgumentCount { get { return 0; } }

        protected override bool IsFunction(object token)
        {
            return token is IFunction && !(token is IFunction1Arg || token is IFunction2Arg || token is IFunction3Arg);
        }
    }
}
