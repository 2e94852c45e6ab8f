namespace SQL_Planner.Interfaces
{
    /// <summary>
    /// A keyword that joins conditions (AND, OR).
    /// </summary>
    public interface IBooleanOperator
    {
    }
}
