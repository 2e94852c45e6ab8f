namespace SQL_Planner.SQL_Token_Types.Literals
{
    /// <summary>
    /// An ODBC date escape such as {d '2024-01-31'}.
    /// </summary>
    public class ODBCDateLiteral : DelimitedLiteral
    {
        public ODBCDateLiteral() : base('{', '}')
        {
        }
    }
}
