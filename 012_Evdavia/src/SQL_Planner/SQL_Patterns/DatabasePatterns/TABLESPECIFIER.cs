namespace SQL_Planner.SQL_Patterns.DatabasePatterns
{
    /// <summary>
    /// A table named in FROM or a JOIN: its connection number (for "2.Table"), name and alias.
    /// </summary>
    public class TABLESPECIFIER
    {
        public string ConnectionID { get; set; }
        public string TableName { get; set; }
        public string AliasName { get; set; }

        public override string ToString()
        {
            return Utilities.WrapSQLTableOrField(TableName) + (string.IsNullOrEmpty(AliasName) ? "" : " AS " + Utilities.WrapSQLTableOrField(AliasName));
        }
    }
}
