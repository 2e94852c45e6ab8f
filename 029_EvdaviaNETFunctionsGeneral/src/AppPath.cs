using System;

namespace Evdavia.NET.Functions.General
{
    /// <summary>Folders of the running program and of files, without a trailing separator.</summary>
    public static class AppPath
    {
        /// <summary>The folder the program runs from.</summary>
        public static string getExecutingPath()
        {
            return AppDomain.CurrentDomain.BaseDirectory.TrimEnd('\\', '/');
        }

        /// <summary>The folder part of a file's path ("" when it has none).</summary>
        public static string StripPathFromFile(string FileName)
        {
            int i = FileName.LastIndexOfAny(new[] { '\\', '/' });
            return i < 0 ? "" : FileName.Substring(0, i);
        }
    }
}
