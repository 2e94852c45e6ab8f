namespace SQL_Planner.Interfaces
{
    /// <summary>
    /// A function name token that takes three arguments.
    /// </summary>
    public interface IFunction3Arg
    {
    }
}
