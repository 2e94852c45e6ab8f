namespace SQL_Planner.SQL_Token_Types.Literals
{
    /// <summary>
    /// A name in double quotes.
    /// </summary>
    public class DoubleQuoteStringLiteral : DelimitedLiteral
    {
        /// <summary>
        /// The scanners build this token with its text, as the literal has to be whole.
        /// </summary>
        public DoubleQuoteStringLiteral(string literal) : base('"', '"')
        {
            AtePortion = literal;
        }
    }
}
