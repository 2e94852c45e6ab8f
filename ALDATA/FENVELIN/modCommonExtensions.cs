using System;
using System.IO;

namespace FENVELIN
{
    public static class modCommonExtensions
    {
        /// <summary>Whether the file exists; where it does not and raiseError is set, a FileNotFoundException.</summary>
        public static bool DoesFileExist(string fileName, bool raiseError)
        {
            if (File.Exists(fileName)) return true;
            if (raiseError) throw new FileNotFoundException("File not found: " + fileName, fileName);
            return false;
        }

        /// <summary>
        /// The value of key in [section] of an INI file, as GetPrivateProfileString reads it:
        /// names match in any case, and a missing file, section or key gives "".
        /// </summary>
        public static string GetINIString(string section, string key, string iniFile)
        {
            if (!File.Exists(iniFile)) return "";
            bool inSection = false;
            foreach (string raw in File.ReadAllLines(iniFile))
            {
                string line = raw.Trim();
                if (line.StartsWith("[") && line.EndsWith("]"))
                    inSection = string.Equals(line.Substring(1, line.Length - 2).Trim(), section, StringComparison.OrdinalIgnoreCase);
                else if (inSection && line.IndexOf('=') > 0 && !line.StartsWith(";")
                         && string.Equals(line.Substring(0, line.IndexOf('=')).Trim(), key, StringComparison.OrdinalIgnoreCase))
                    return line.Substring(line.IndexOf('=') + 1).Trim();
            }
            return "";
        }
    }
}
