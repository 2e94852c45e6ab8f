/*
 * Declares the licensor's side of the integration. IIntegrator gathers licensing, white-labelling,
 * repository settings, feature support and application events behind one object, along with
 * culture, database type and session variables. Licence counts come back as ints and licensed
 * modules as flags. Through IAppEvents the licensor answers each module launch with a
 * ContinuationAction.
 */
using System.Collections.Generic;
using System.Drawing;

namespace Evdavia.NET.Integration.Interfaces
{
	// The licensor plug-in that the SDK loads by name (LOAD.INI): licensing, branding, repository
	// location, supported features and the veto on each module launch.

	/// <summary>A licensor's answer before a module starts; anything but Continue stops the launch.</summary>
	public enum ContinuationAction
	{
		Continue = 0,
		/// <summary>
		/// Cancel is the only other value, so a launch handler either lets a module start or stops
		/// it.
		/// </summary>
		Cancel = 1
	}

	public interface IIntegrator
	{
		ILicensing Licensing { get; }
		IWhiteLabelling WhiteLabelling { get; }
		IRepositorySettings Repository { get; }
		IFeatureSupport FeautrueSupport { get; }
		IAppEvents AppEvents { get; }
		string CultureCode { get; set; }
		/// <summary>The connection type number of the integrated database.</summary>
		int DatabaseSystemType { get; }
		/// <summary>
		/// Maps a string key to each variable, and the setter lets the whole dictionary be
		/// replaced.
		/// </summary>
		Dictionary<string, ISessionVariable> SessionVariables { get; set; }
	}

	public interface ILicensing
	{
		bool UsesEvdaviaLicensing { get; }
		/// <summary>
		/// RepositoryConnectionString is settable here and again on IFeatureSupport. These are
		/// separate members, and nothing declared here ties their values together.
		/// </summary>
		string RepositoryConnectionString { get; set; }
		string IntegratedDBConnectionString { get; set; }
		string IntegrationKey { get; }
		string IntegrationPartner { get; }
		int ReportManagerLicenses { get; }
		int GeneratorLicenses { get; }
		int TrialMechanismDays { get; }
		int ViewerLicenses { get; }
		bool AdministratorToolLicensed { get; }
		bool OLAPManagerLicensed { get; }
		bool ETLManagerLicensed { get; }
		bool RequestServerLicensed { get; }
		/// <summary>
		/// This is the one method of ILicensing; every other member is a property.
		/// </summary>
		string[] SystemUserList();
	}

	public interface IWhiteLabelling
	{
		string ProductName { get; }
		string IntegratedProductVersion { get; }
		string OLAPManagerAlias { get; }
		string ETLManagerAlias { get; }
		string ViewerAlias { get; }
		Image ViewerIcon { get; }
		string DataDictionaryLink { get; }
		bool SplashScreenEnabled { get; }
		Image SplashScreenImage { get; }
		bool UseResourceOverriders { get; }
		/// <summary>
		/// The three overriders are typed object, so a user must cast them to whatever type the
		/// implementer puts there.
		/// </summary>
		object LabelResourceOverriders { get; }
		object ErrorMessagesResourceOverriders { get; }
		object PromptResourceOverriders { get; }
	}

	public interface IRepositorySettings
	{
		/// <summary>Folder holding the repository file evdavia.svd.</summary>
		string Path { get; }
		string MetaDataCAB { get; }
		string TemplatesCAB { get; }
	}

	public interface IFeatureSupport
	{
		string RepositoryConnectionString { get; set; }
		bool Community { get; }
		bool OLAP { get; }
		bool ETL { get; }
		bool SecurityManager { get; }
		bool Tenanting { get; }
		bool UseUserLevelSecurityMode { get; }
		bool UseReportMaintenanceLevels { get; }
		IRequireIntegratedEntities RequireIntegratedEntities { get; }
	}

	/// <summary>Tables the licensor needs in the integrated database, created when missing.</summary>
	public interface IRequireIntegratedEntities
	{
		bool Required { get; }
		/// <summary>
		/// Each entry pairs a string key with a specifier that carries the table's name and the
		/// script that creates it.
		/// </summary>
		Dictionary<string, IEntitySpecifier> EntityDefinitions { get; }
	}

	public interface IEntitySpecifier
	{
		string Name { get; }
		string CreationScript { get; }
	}

	public interface IAppEvents
	{
		/// <summary>
		/// Every launch check gets the same three arguments: whether it runs silently, and both
		/// connection strings.
		/// </summary>
		ContinuationAction BeforeReportManagerLaunch(bool Silent, string RepositoryConnectionString, string IntegratedConnectionString);
		ContinuationAction BeforeAdministratorToolLaunch(bool Silent, string RepositoryConnectionString, string IntegratedConnectionString);
		ContinuationAction BeforeOLAPManagerLaunch(bool Silent, string RepositoryConnectionString, string IntegratedConnectionString);
		ContinuationAction BeforeReportViewerLaunch(bool Silent, string RepositoryConnectionString, string IntegratedConnectionString);
		ContinuationAction BeforeLicenseManagerLaunch(bool Silent, string RepositoryConnectionString, string IntegratedConnectionString);
		ContinuationAction BeforeSecurityManagerLaunch(bool Silent, string RepositoryConnectionString, string IntegratedConnectionString);
		/// <summary>
		/// Answers a set of connect details with the same Continue or Cancel that the launch checks
		/// use.
		/// </summary>
		ContinuationAction ValidateConnectDetails(string Server, string Catalog, string User, string Password);
	}
}
