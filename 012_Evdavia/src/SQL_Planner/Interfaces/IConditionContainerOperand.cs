namespace SQL_Planner.Interfaces
{
    /// <summary>
    /// A part that a CONDITIONCONTAINER holds: a condition or a nested container.
    /// </summary>
    public interface IConditionContainerOperand
    {
        string ToString(Utilities.Renamer renamer);
    }
}
