using FENVELIN;

namespace Evdavia.NET.Functions.General
{
    /// <summary>Settings of one INI file.</summary>
    public class CINIFile
    {
        private readonly string mstrFile;

        public CINIFile(string FileName)
        {
            mstrFile = FileName;
        }

        /// <summary>The value of Key in [Section], or Default where the file, section or key is missing or empty.</summary>
        public object Item(string Key, string Section, object Default)
        {
            string s = modCommonExtensions.GetINIString(Section, Key, mstrFile);
            return s == "" ? Default : s;
        }
    }
}
