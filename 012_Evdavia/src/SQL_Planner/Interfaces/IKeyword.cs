namespace SQL_Planner.Interfaces
{
    /// <summary>
    /// A token that is an SQL keyword.
    /// </summary>
    public interface IKeyword
    {
    }
}
