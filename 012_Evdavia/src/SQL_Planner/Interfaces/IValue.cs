namespace SQL_Planner.Interfaces
{
    /// <summary>
    /// A literal value token.
    /// </summary>
    public interface IValue
    {
    }
}
