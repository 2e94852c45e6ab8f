Imports System.Drawing
Imports Evdavia.NET.Integration.Interfaces

''' <summary>
''' The licensor plug-in the tests load (by LOAD.INI or by name). It grants no licence and no trial;
''' the features, repository and launch answer come from the shared fields the tests set.
''' </summary>
Public Class TestLicensor
    Implements IIntegrator, ILicensing, IWhiteLabelling, IRepositorySettings, IFeatureSupport, IAppEvents, IRequireIntegratedEntities

    ''' <summary>
    ''' Every instance reads these shared fields, so a test sets them before the host loads the
    ''' plug-in, and the values persist across instances and tests until Reset runs again.
    ''' </summary>
    Public Shared RepositoryPath As String = ""
    Public Shared Key As String = ""
    Public Shared DbType As Integer
    ''' <summary>
    ''' Feature names looked up by exact, case-sensitive match: "EvdaviaLicensing", "Community",
    ''' "OLAP", "ETL", "SecurityManager", "Tenanting", "UserLevels" and "MaintenanceLevels"; any
    ''' other entry has no effect.
    ''' </summary>
    Public Shared Flags As New HashSet(Of String)
    ''' <summary>
    ''' The single result returned by all six launch events and by ValidateConnectDetails, so one
    ''' assignment decides every launch question.
    ''' </summary>
    Public Shared Answer As ContinuationAction
    Public Shared Users As String()
    ''' <summary>
    ''' An empty dictionary makes Required false; adding any TestEntity turns it true and exposes
    ''' that entity through EntityDefinitions.
    ''' </summary>
    Public Shared Entities As New Dictionary(Of String, IEntitySpecifier)
    ''' <summary>
    ''' Any non-Nothing object switches UseResourceOverriders on and is handed out for the label,
    ''' error-message and prompt overriders alike.
    ''' </summary>
    Public Shared Overriders As Object

    ''' <summary>
    ''' Call at the start of each test: it sets the repository path and returns every other shared
    ''' field to its default, with Answer back to Continue, so no earlier test's choices leak in.
    ''' </summary>
    Public Shared Sub Reset(ByVal Path As String)
        RepositoryPath = Path : Key = "" : DbType = 0 : Flags.Clear() : Answer = ContinuationAction.Continue
        Users = Nothing : Entities.Clear() : Overriders = Nothing
    End Sub

    ''' <summary>
    ''' Every facet property returns Me, so the host sees one object behind all the interfaces, and
    ''' all answers come from the shared fields above.
    ''' </summary>
    Private ReadOnly Property Licensing As ILicensing Implements IIntegrator.Licensing
        Get
            Return Me
        End Get
    End Property
    Private ReadOnly Property WhiteLabelling As IWhiteLabelling Implements IIntegrator.WhiteLabelling
        Get
            Return Me
        End Get
    End Property
    Private ReadOnly Property Repository As IRepositorySettings Implements IIntegrator.Repository
        Get
            Return Me
        End Get
    End Property
    Private ReadOnly Property FeautrueSupport As IFeatureSupport Implements IIntegrator.FeautrueSupport
        Get
            Return Me
        End Get
    End Property
    Private ReadOnly Property AppEvents As IAppEvents Implements IIntegrator.AppEvents
        Get
            Return Me
        End Get
    End Property
    ''' <summary>
    ''' The host may set CultureCode and SessionVariables; nothing in this class reads them.
    ''' </summary>
    Public Property CultureCode As String Implements IIntegrator.CultureCode
    ''' <summary>
    ''' DbType is read on every call, so a change made after the plug-in is loaded is still seen.
    ''' </summary>
    Public ReadOnly Property DatabaseSystemType As Integer Implements IIntegrator.DatabaseSystemType
        Get
            Return DbType
        End Get
    End Property
    Public Property SessionVariables As Dictionary(Of String, ISessionVariable) Implements IIntegrator.SessionVariables

    ' Licensing: nothing granted.
    Public ReadOnly Property UsesEvdaviaLicensing As Boolean Implements ILicensing.UsesEvdaviaLicensing
        Get
            Return Flags.Contains("EvdaviaLicensing")
        End Get
    End Property
    ''' <summary>
    ''' One backing value implements both interfaces' connection string, so a value set through
    ''' ILicensing is read back through IFeatureSupport and the other way round.
    ''' </summary>
    Public Property RepositoryConnectionString As String Implements ILicensing.RepositoryConnectionString, IFeatureSupport.RepositoryConnectionString
    Public Property IntegratedDBConnectionString As String Implements ILicensing.IntegratedDBConnectionString
    Public ReadOnly Property IntegrationKey As String Implements ILicensing.IntegrationKey
        Get
            Return Key
        End Get
    End Property
    Public ReadOnly Property IntegrationPartner As String = "SDKTestPartner" Implements ILicensing.IntegrationPartner
    ''' <summary>
    ''' Licence counts stay at zero and the licensed flags stay False because these read-only
    ''' auto-properties are never assigned; TrialMechanismDays is likewise zero.
    ''' </summary>
    Public ReadOnly Property ReportManagerLicenses As Integer Implements ILicensing.ReportManagerLicenses
    Public ReadOnly Property GeneratorLicenses As Integer Implements ILicensing.GeneratorLicenses
    Public ReadOnly Property TrialMechanismDays As Integer Implements ILicensing.TrialMechanismDays
    Public ReadOnly Property ViewerLicenses As Integer Implements ILicensing.ViewerLicenses
    Public ReadOnly Property AdministratorToolLicensed As Boolean Implements ILicensing.AdministratorToolLicensed
    Public ReadOnly Property OLAPManagerLicensed As Boolean Implements ILicensing.OLAPManagerLicensed
    Public ReadOnly Property ETLManagerLicensed As Boolean Implements ILicensing.ETLManagerLicensed
    Public ReadOnly Property RequestServerLicensed As Boolean Implements ILicensing.RequestServerLicensed
    ''' <summary>
    ''' Returns the shared array as it stands, which is Nothing after Reset until a test assigns
    ''' Users.
    ''' </summary>
    Public Function SystemUserList() As String() Implements ILicensing.SystemUserList
        Return Users
    End Function

    ' White labelling.
    Public ReadOnly Property ProductName As String = "SDK Test" Implements IWhiteLabelling.ProductName
    Public ReadOnly Property IntegratedProductVersion As String = "1" Implements IWhiteLabelling.IntegratedProductVersion
    Public ReadOnly Property OLAPManagerAlias As String = "OLAP Manager" Implements IWhiteLabelling.OLAPManagerAlias
    Public ReadOnly Property ETLManagerAlias As String = "ETL Manager" Implements IWhiteLabelling.ETLManagerAlias
    Public ReadOnly Property ViewerAlias As String = "Viewer" Implements IWhiteLabelling.ViewerAlias
    Public ReadOnly Property ViewerIcon As Image Implements IWhiteLabelling.ViewerIcon
    Public ReadOnly Property DataDictionaryLink As String = "" Implements IWhiteLabelling.DataDictionaryLink
    Public ReadOnly Property SplashScreenEnabled As Boolean Implements IWhiteLabelling.SplashScreenEnabled
    Public ReadOnly Property SplashScreenImage As Image Implements IWhiteLabelling.SplashScreenImage
    Public ReadOnly Property UseResourceOverriders As Boolean Implements IWhiteLabelling.UseResourceOverriders
        Get
            Return Overriders IsNot Nothing
        End Get
    End Property
    ''' <summary>
    ''' One property implements all three overrider members, so each returns the same Overriders
    ''' object.
    ''' </summary>
    Public ReadOnly Property LabelResourceOverriders As Object Implements IWhiteLabelling.LabelResourceOverriders, IWhiteLabelling.ErrorMessagesResourceOverriders, IWhiteLabelling.PromptResourceOverriders
        Get
            Return Overriders
        End Get
    End Property

    ' Repository.
    Public ReadOnly Property Path As String Implements IRepositorySettings.Path
        Get
            ' Reads the shared path set by Reset, so each test can point the host at its own
            ' repository folder.
            Return RepositoryPath
        End Get
    End Property
    Public ReadOnly Property MetaDataCAB As String = "" Implements IRepositorySettings.MetaDataCAB
    Public ReadOnly Property TemplatesCAB As String = "" Implements IRepositorySettings.TemplatesCAB

    ' Features, by name in Flags.
    Private ReadOnly Property Community As Boolean Implements IFeatureSupport.Community
        Get
            ' Each feature flag is a lookup in Flags at call time, so a test toggles a feature by
            ' adding or removing its name.
            Return Flags.Contains("Community")
        End Get
    End Property
    Private ReadOnly Property OLAP As Boolean Implements IFeatureSupport.OLAP
        Get
            Return Flags.Contains("OLAP")
        End Get
    End Property
    Private ReadOnly Property ETL As Boolean Implements IFeatureSupport.ETL
        Get
            Return Flags.Contains("ETL")
        End Get
    End Property
    Private ReadOnly Property SecurityManager As Boolean Implements IFeatureSupport.SecurityManager
        Get
            Return Flags.Contains("SecurityManager")
        End Get
    End Property
    Private ReadOnly Property Tenanting As Boolean Implements IFeatureSupport.Tenanting
        Get
            Return Flags.Contains("Tenanting")
        End Get
    End Property
    Private ReadOnly Property UseUserLevelSecurityMode As Boolean Implements IFeatureSupport.UseUserLevelSecurityMode
        Get
            Return Flags.Contains("UserLevels")
        End Get
    End Property
    Private ReadOnly Property UseReportMaintenanceLevels As Boolean Implements IFeatureSupport.UseReportMaintenanceLevels
        Get
            Return Flags.Contains("MaintenanceLevels")
        End Get
    End Property
    Private ReadOnly Property RequireIntegratedEntities As IRequireIntegratedEntities Implements IFeatureSupport.RequireIntegratedEntities
        Get
            Return Me
        End Get
    End Property
    Private ReadOnly Property Required As Boolean Implements IRequireIntegratedEntities.Required
        Get
            Return Entities.Count > 0
        End Get
    End Property
    ''' <summary>
    ''' Returns the live shared dictionary, not a copy, so entries added after load are visible and
    ''' any change a caller makes alters the shared state.
    ''' </summary>
    Private ReadOnly Property EntityDefinitions As Dictionary(Of String, IEntitySpecifier) Implements IRequireIntegratedEntities.EntityDefinitions
        Get
            Return Entities
        End Get
    End Property

    ' Launch events: each answers Answer.
    Private Function Before(ByVal Silent As Boolean, ByVal RepositoryConnectionString As String, ByVal IntegratedConnectionString As String) As ContinuationAction _
        Implements IAppEvents.BeforeReportManagerLaunch, IAppEvents.BeforeAdministratorToolLaunch, IAppEvents.BeforeOLAPManagerLaunch,
                   IAppEvents.BeforeReportViewerLaunch, IAppEvents.BeforeLicenseManagerLaunch, IAppEvents.BeforeSecurityManagerLaunch
        ' One method implements all six Before…Launch events; its arguments are ignored and only
        ' Answer decides.
        Return Answer
    End Function
    Private Function ValidateConnectDetails(ByVal Server As String, ByVal Catalog As String, ByVal User As String, ByVal Password As String) As ContinuationAction Implements IAppEvents.ValidateConnectDetails
        ' Server, catalog and credentials are ignored; the result is Answer, like the launch
        ' events.
        Return Answer
    End Function
End Class

''' <summary>A table the licensor needs in the integrated database.</summary>
Public Class TestEntity : Implements IEntitySpecifier
    Public Sub New(ByVal Name As String, ByVal Script As String)
        ' Both values are stored as given, with no checks on the name or the script.
        Me.Name = Name : CreationScript = Script
    End Sub
    Public ReadOnly Property Name As String Implements IEntitySpecifier.Name
    Public ReadOnly Property CreationScript As String Implements IEntitySpecifier.CreationScript
End Class
