namespace SQL_Planner.Interfaces
{
    /// <summary>
    /// A function name token that takes one argument.
    /// </summary>
    public interface IFunction1Arg
    {
    }
}
