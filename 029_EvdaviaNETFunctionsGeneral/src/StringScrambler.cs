using System.Text;

namespace Evdavia.NET.Functions.General
{
    /// <summary>
    /// Scrambles a word for the command line of the engine: each character as its 3-digit ASCII
    /// code (5-digit Unicode code, prefixed "UNICODE:"), each code raised by the next digit of the
    /// key's own codes.
    /// </summary>
    public static class StringScrambler
    {
        public static string Scramble(string Word, string ScrambleKey, bool UseUnicode)
        {
            int len = UseUnicode ? 5 : 3;
            string word = ToCodes(Word, UseUnicode);
            string key = ToCodes(ScrambleKey, UseUnicode);
            var sb = new StringBuilder(UseUnicode ? "UNICODE:" : "");
            int k = 1;
            for (int pos = 0; pos < word.Length; pos += len)
            {
                // The key index wraps before the key's last digit, as the engine reads it.
                if (k > key.Length - 1) k = 1;
                long code = long.Parse(word.Substring(pos, len)) + (key[k - 1] - '0');
                string s = new string('0', len) + code;
                sb.Append(s.Substring(s.Length - len));
                k++;
            }
            return sb.ToString();
        }

        private static string ToCodes(string s, bool UseUnicode)
        {
            var sb = new StringBuilder();
            foreach (char c in s ?? "")
                sb.Append(UseUnicode ? ((int)c).ToString("00000") : Microsoft.VisualBasic.Strings.Asc(c).ToString("000"));
            return sb.ToString();
        }
    }
}
