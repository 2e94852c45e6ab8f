using System;
using System.IO;
using FENVELIN;

namespace ALDATA
{
    /// <summary>
    /// The SaaS database's connection string: the one given, or where that is empty the
    /// "ConnectionString" of section [SAASDB] in the INI file beside this library (ALDATA.ini).
    /// </summary>
    public class CSAASDB
    {
        public CSAASDB(string connectionString)
        {
            if (connectionString == "")
            {
                string ini = Path.ChangeExtension(new Uri(typeof(CSAASDB).Assembly.CodeBase).LocalPath, ".ini");
                connectionString = modCommonExtensions.GetINIString("SAASDB", "ConnectionString", ini);
            }
            ConnectionString = connectionString;
        }

        public string ConnectionString { get; private set; }
    }
}
