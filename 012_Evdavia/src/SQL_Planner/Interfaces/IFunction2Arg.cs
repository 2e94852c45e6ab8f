namespace SQL_Planner.Interfaces
{
    /// <summary>
    /// A function name token that takes two arguments.
    /// </summary>
    public interface IFunction2Arg
    {
    }
}
