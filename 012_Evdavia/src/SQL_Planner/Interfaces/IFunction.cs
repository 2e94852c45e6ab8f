namespace SQL_Planner.Interfaces
{
    /// <summary>
    /// A function name token.
    /// </summary>
    public interface IFunction
    {
    }
}
