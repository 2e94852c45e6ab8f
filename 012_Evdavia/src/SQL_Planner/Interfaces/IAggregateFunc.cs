namespace SQL_Planner.Interfaces
{
    /// <summary>
    /// An aggregate function name token (SUM, COUNT, ...).
    /// </summary>
    public interface IAggregateFunc
    {
    }
}
