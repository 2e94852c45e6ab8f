using System.Collections.Generic;
using Evdavia.NET.Integration.Interfaces;

namespace EvdaviaNET.Tests
{
    /// <summary>The licensor plug-in the tests load through LOAD.INI: it names the repository folder and grants nothing.</summary>
    public class TestLicensor : IIntegrator, IRepositorySettings, IFeatureSupport
    {
        public static string RepositoryPath = "";

        public ILicensing Licensing { get { return null; } }
        public IWhiteLabelling WhiteLabelling { get { return null; } }
        public IRepositorySettings Repository { get { return this; } }
        public IFeatureSupport FeautrueSupport { get { return this; } }
        public IAppEvents AppEvents { get { return null; } }
        public string CultureCode { get; set; }
        public int DatabaseSystemType { get { return 0; } }
        public Dictionary<string, ISessionVariable> SessionVariables { get; set; }

        public string Path { get { return RepositoryPath; } }
        public string MetaDataCAB { get { return ""; } }
        public string TemplatesCAB { get { return ""; } }

        // No optional feature is supported.
        public string RepositoryConnectionString { get; set; }
        public bool Community { get { return false; } }
        public bool OLAP { get { return false; } }
        public bool ETL { get { return false; } }
        public bool SecurityManager { get { return false; } }
        public bool Tenanting { get { return false; } }
        public bool UseUserLevelSecurityMode { get { return false; } }
        public bool UseReportMaintenanceLevels { get { return false; } }
        public IRequireIntegratedEntities RequireIntegratedEntities { get { return null; } }
    }
}
