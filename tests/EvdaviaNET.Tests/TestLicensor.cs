/*
 * One class implements all six integration interfaces, and each interface-typed property returns
 * this, so the SDK reaches every setting through the same object. Almost every value is fixed: no
 * features, no licences, no trial, and every launch hook returns Continue. Three statics can
 * change: RepositoryPath, which SessionBase sets, and ViewerName and Key, which
 * WhiteLabellingTests sets and resets in its finally block. Since these statics are shared by
 * every test, a test that changes one must restore it.
 */
using System.Collections.Generic;
using System.Drawing;
using Evdavia.NET.Integration.Interfaces;

namespace EvdaviaNET.Tests
{
    /// <summary>The licensor plug-in the tests load through LOAD.INI: it names the repository folder and the viewer, and grants nothing.</summary>
    public class TestLicensor : IIntegrator, IRepositorySettings, IFeatureSupport, ILicensing, IWhiteLabelling, IAppEvents
    {
        /// <summary>
        /// Returned by Path; empty until a session sets it.
        /// </summary>
        public static string RepositoryPath = "";
        /// <summary>
        /// The default viewer alias; WhiteLabellingTests restores exactly this text.
        /// </summary>
        public static string ViewerName = "Test Viewer";
        /// <summary>
        /// Returned as IntegrationKey; empty unless a test sets it.
        /// </summary>
        public static string Key = "";

        public ILicensing Licensing { get { return this; } }
        public IWhiteLabelling WhiteLabelling { get { return this; } }
        public IRepositorySettings Repository { get { return this; } }
        public IFeatureSupport FeautrueSupport { get { return this; } }
        public IAppEvents AppEvents { get { return this; } }
        public string CultureCode { get; set; }
        /// <summary>
        /// Always 0; no other database system type is ever reported.
        /// </summary>
        public int DatabaseSystemType { get { return 0; } }
        /// <summary>
        /// Settable, so the SDK can store its variables here.
        /// </summary>
        public Dictionary<string, ISessionVariable> SessionVariables { get; set; }

        /// <summary>
        /// The repository folder the SDK is given, taken from the static on each read.
        /// </summary>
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
        /// <summary>
        /// Null: no integrated entities are required.
        /// </summary>
        public IRequireIntegratedEntities RequireIntegratedEntities { get { return null; } }

        // Licensing: no licence, no trial.
        public bool UsesEvdaviaLicensing { get { return false; } }
        public string IntegratedDBConnectionString { get; set; }
        /// <summary>
        /// Follows the static Key, so a test can change it without building a new licensor.
        /// </summary>
        public string IntegrationKey { get { return Key; } }
        public string IntegrationPartner { get { return "TestPartner"; } }
        public int ReportManagerLicenses { get { return 0; } }
        public int GeneratorLicenses { get { return 0; } }
        public int TrialMechanismDays { get { return 0; } }
        public int ViewerLicenses { get { return 0; } }
        public bool AdministratorToolLicensed { get { return false; } }
        public bool OLAPManagerLicensed { get { return false; } }
        public bool ETLManagerLicensed { get { return false; } }
        public bool RequestServerLicensed { get { return false; } }
        /// <summary>
        /// Returns a new empty array on each call: no system users.
        /// </summary>
        public string[] SystemUserList() { return new string[0]; }

        public string ProductName { get { return "Test Product"; } }
        public string IntegratedProductVersion { get { return "1"; } }
        public string OLAPManagerAlias { get { return "Test Cubes"; } }
        public string ETLManagerAlias { get { return "Test Loads"; } }
        /// <summary>
        /// Follows the static ViewerName; WhiteLabellingTests expects the viewer window title to
        /// match it.
        /// </summary>
        public string ViewerAlias { get { return ViewerName; } }
        public Image ViewerIcon { get { return null; } }
        public string DataDictionaryLink { get { return ""; } }
        public bool SplashScreenEnabled { get { return false; } }
        public Image SplashScreenImage { get { return null; } }
        public bool UseResourceOverriders { get { return false; } }
        public object LabelResourceOverriders { get { return null; } }
        public object ErrorMessagesResourceOverriders { get { return null; } }
        public object PromptResourceOverriders { get { return null; } }

        // Every launch may go ahead.
        public ContinuationAction BeforeReportManagerLaunch(bool Silent, string RepositoryConnectionString, string IntegratedConnectionString) { return ContinuationAction.Continue; }
        public ContinuationAction BeforeAdministratorToolLaunch(bool Silent, string RepositoryConnectionString, string IntegratedConnectionString) { return ContinuationAction.Continue; }
        public ContinuationAction BeforeOLAPManagerLaunch(bool Silent, string RepositoryConnectionString, string IntegratedConnectionString) { return ContinuationAction.Continue; }
        public ContinuationAction BeforeReportViewerLaunch(bool Silent, string RepositoryConnectionString, string IntegratedConnectionString) { return ContinuationAction.Continue; }
        public ContinuationAction BeforeLicenseManagerLaunch(bool Silent, string RepositoryConnectionString, string IntegratedConnectionString) { return ContinuationAction.Continue; }
        public ContinuationAction BeforeSecurityManagerLaunch(bool Silent, string RepositoryConnectionString, string IntegratedConnectionString) { return ContinuationAction.Continue; }
        /// <summary>
        /// Any server, catalog, user and password pass.
        /// </summary>
        public ContinuationAction ValidateConnectDetails(string Server, string Catalog, string User, string Password) { return ContinuationAction.Continue; }
    }
}
