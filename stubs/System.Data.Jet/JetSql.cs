// Part of the Jet stand-in: rewrites the Access SQL that the code sends into SQLite's dialect.
// String literals and [bracketed] names pass through as they are (SQLite reads [names] itself).
using System.Collections.Generic;
using System.Globalization;
using System.Text;

namespace System.Data.Jet
{
    public static class JetSql
    {
        private static readonly Dictionary<string, string> Functions = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase)
        {
            { "UCASE", "UPPER" }, { "LCASE", "LOWER" }, { "MID", "SUBSTR" }, { "LEN", "LENGTH" }, { "NOW", "DATETIME" }
        };

        public static string ToSqlite(string sql)
        {
            var sb = new StringBuilder(sql.Length + 16);
            var limits = new Dictionary<int, string>();   // TOP n per parenthesis depth
            int depth = 0, i = 0, n = sql.Length;
            string lastWord = "";
            while (i < n)
            {
                char c = sql[i];
                if (c == '\'' || c == '[')
                {
                    int end = Close(sql, i, c == '[' ? ']' : '\'');
                    sb.Append(sql, i, end - i);
                    i = end;
                }
                else if (c == '"')
                {
                    // Access reads "text" as a string literal.
                    int end = Close(sql, i, '"');
                    sb.Append('\'').Append(sql.Substring(i + 1, Math.Max(0, end - i - 2)).Replace("\"\"", "\"").Replace("'", "''")).Append('\'');
                    i = end;
                }
                else if (c == '#')
                {
                    int end = sql.IndexOf('#', i + 1);
                    DateTime d = DateTime.Parse(sql.Substring(i + 1, end - i - 1), CultureInfo.InvariantCulture);
                    sb.Append('\'').Append(d.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture)).Append('\'');
                    i = end + 1;
                }
                else if (c == '&')
                {
                    sb.Append("||");
                    i++;
                }
                else if (c == '(') { depth++; sb.Append(c); i++; lastWord = ""; }
                else if (c == ')')
                {
                    string limit;
                    if (limits.TryGetValue(depth, out limit)) { sb.Append(" LIMIT ").Append(limit); limits.Remove(depth); }
                    depth--; sb.Append(c); i++;
                }
                else if (char.IsLetter(c) || c == '_')
                {
                    int start = i;
                    while (i < n && (char.IsLetterOrDigit(sql[i]) || sql[i] == '_')) i++;
                    string word = sql.Substring(start, i - start);
                    string upper = word.ToUpperInvariant();
                    int j = i;
                    while (j < n && char.IsWhiteSpace(sql[j])) j++;
                    string f;
                    if (upper == "TOP" && (lastWord == "SELECT" || lastWord == "DISTINCT"))
                    {
                        int k = j;
                        while (k < n && char.IsDigit(sql[k])) k++;
                        limits[depth] = sql.Substring(j, k - j);
                        i = k;
                        continue;
                    }
                    if (j < n && sql[j] == '(' && Functions.TryGetValue(word, out f)) word = f;
                    sb.Append(word);
                    if (upper == "DELETE" && j < n && sql[j] == '*') i = j + 1;   // DELETE * FROM
                    lastWord = upper;
                }
                else { sb.Append(c); i++; }
            }
            string top;
            if (limits.TryGetValue(0, out top))
            {
                string s = sb.ToString().TrimEnd();
                bool semi = s.EndsWith(";");
                return s.TrimEnd(';').TrimEnd() + " LIMIT " + top + (semi ? ";" : "");
            }
            return sb.ToString();
        }

        // Index just past the closing quote or bracket, with doubled quotes read as one.
        private static int Close(string sql, int start, char close)
        {
            int i = start + 1;
            while (i < sql.Length)
            {
                if (sql[i] == close)
                {
                    if (close != ']' && i + 1 < sql.Length && sql[i + 1] == close) { i += 2; continue; }
                    return i + 1;
                }
                i++;
            }
            return sql.Length;
        }
    }
}
