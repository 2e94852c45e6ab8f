namespace SQL_Planner.SQL_Token_Types.Literals
{
    /// <summary>
    /// A name in square brackets.
    /// </summary>
    public class SquareBracketStringLiteral : DelimitedLiteral
    {
        public SquareBracketStringLiteral() : base('[', ']')
        {
        }
    }
}
