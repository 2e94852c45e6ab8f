using System;

namespace SQL_Planner.Parser
{
    /// <summary>
    /// One token found by TokenScanner2.Scan: its text, kind, place in the SQL text and eater type.
    /// </summary>
    public class TokenInfo
    {
        public string Token { get; set; }
        public int TokenID { get; set; }
        public int StartPos { get; set; }
        public int EndPos { get; set; }
        public Type Type { get; set; }
    }
}
