namespace SQL_Planner.SQL_Token_Types.Literals
{
    /// <summary>
    /// A string in single quotes.
    /// </summary>
    public class SingleQuoteStringLiteral : DelimitedLiteral
    {
        /// <summary>
        /// The scanners build this token with its text, as the literal has to be whole.
        /// </summary>
        public SingleQuoteStringLiteral(string literal) : base('\'', '\'')
        {
            AtePortion = literal;
        }
    }
}
