// Part of the Jet stand-in: rewrites the Access SQL that the code sends into SQLite's dialect
// (UCASE/LCASE, SELECT TOP n, @@IDENTITY, positional ? parameters). String literals and
// [bracketed] names pass through as they are: SQLite reads [names] itself.
using System.Collections.Generic;
using System.Text;

namespace System.Data.Jet
{
    public static class JetSql
    {
        private static readonly Dictionary<string, string> Functions = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase)
        {
            { "UCASE", "UPPER" }, { "LCASE", "LOWER" }
        };

        public static string ToSqlite(string sql)
        {
            var sb = new StringBuilder(sql.Length + 16);
            var limits = new Dictionary<int, string>();   // TOP n per parenthesis depth
            int depth = 0, i = 0, n = sql.Length, marks = 0;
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
                else if (c == '?')
                {
                    // OLE DB's positional parameter marks, named in order for SQLite.
                    sb.Append("@p").Append(++marks);
                    i++;
                }
                else if (string.Compare(sql, i, "@@IDENTITY", 0, 10, StringComparison.OrdinalIgnoreCase) == 0)
                {
                    sb.Append("last_insert_rowid()");
                    i += 10;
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
                        // SELECT TOP n ... becomes SELECT ... LIMIT n at the end of its (sub)query.
                        int k = j;
                        while (k < n && char.IsDigit(sql[k])) k++;
                        limits[depth] = sql.Substring(j, k - j);
                        i = k;
                        continue;
                    }
                    if (j < n && sql[j] == '(' && Functions.TryGetValue(word, out f)) word = f;
                    sb.Append(word);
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

        // Index just past the closing quote or bracket; a doubled quote inside a literal is one quote.
        private static int Close(string sql, int start, char close)
        {
            int i = start + 1;
            while (i < sql.Length)
            {
                if (sql[i] == close)
                {
                    if (close == '\'' && i + 1 < sql.Length && sql[i + 1] == '\'') { i += 2; continue; }
                    return i + 1;
                }
                i++;
            }
            return sql.Length;
        }
    }
}
