namespace SQL_Planner.Interfaces
{
    /// <summary>
    /// Its only Literal and InSelectfields that need to recognise that they
    /// may be followed by and AS alias portion
    /// </summary>
    public interface IOperand
    {
        /// <summary>
        /// Alias written after the operand, if there is one.
        /// </summary>
        string Alias { get; set; }
    }
}
