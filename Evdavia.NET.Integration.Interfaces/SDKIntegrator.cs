using System.Collections.Generic;

namespace Evdavia.NET.Integration.Interfaces
{
	// What the integration SDK offers a host program: licence queries against the loaded licensor,
	// the session state it passes on, and the launcher of the product's modules.

	public interface ISDKIntegrator
	{
		string TenantCode { get; set; }
		string RepositoryCode { get; set; }
		string LanguageCode { get; set; }
		ILauncher Launcher { get; }
		void LoadLicenseIntegrationLibrary();
		void LoadLicenseIntegrationLibrary(string AssemblyName, string IntegrationClassName);
		void LoadLicenseIntegrationLibrary(string LoadPath);
		IModule Modules { get; set; }
		int ReportManagerLicenses();
		int GeneratorLicenses();
		int TrialMechanismDays();
		bool AdminToolLicense();
		bool OLAPLicense();
		bool ETLLicensed();
		int ViewerLicenses();
		long UserLevel { get; set; }
		IIntegrator Specifics { get; }
		void Validate();
		IDatabaseConnection DatabaseConnectionDetails { get; set; }
		ISystemUser SystemUser { get; set; }
		IEventControl EventControl { get; }
		Dictionary<string, ISessionVariable> SessionVariables { get; }
		IDebugSettings DebugSettings { get; }
		ISplashScreen SplashScreen { get; }
		object ErrorMessagesResourceOverriders { get; }
		object LabelResourceOverriders { get; }
		object PromptResourceOverriders { get; }
		bool UseResourceOverriders { get; }
	}

	public interface ISyncUsers
	{
		bool SyncUsers(string[] UserList, string[] AdminList);
		bool SyncUsers(string[] UserList, string[] AdminList, string PasswordDefault);
		bool SyncUsers(string[] UserList, string[] AdminList, string PasswordDefault, string TenantCode);
	}

	public interface ILauncher
	{
		long LaunchModule(string ModuleCode, bool WaitUntilComplete, bool EnforceLaunchAssertions,
			bool ElevateProcessToAdmin = false, string OverrideCoreEXE = "");
	}

	// The SDK's own objects behind ISDKIntegrator; no caller reaches a member through these.
	public interface IModule { }
	public interface ISystemUser { }
	public interface IEventControl { }
	public interface IDebugSettings { }
	public interface IDatabaseConnection { }
	public interface ISplashScreen { }
}
