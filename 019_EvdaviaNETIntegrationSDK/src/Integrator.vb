' Loads a licensing integration component by reflection and lets the host query licences,
' repository settings, white-labelling resources and users through it. A load overload reads
' LOAD.INI to find the component's DLL and class, creates the instance and hands it the session
' variables, culture code and, where it uses built-in licensing, a connection string to the
' repository file. Most later calls first push the current session variables onto the component
' and then read from it, so a load overload must run before Specifics, the licence functions or
' user sync are used. The evdavia.svd file under Specifics.Repository.Path is shared by the
' licence queries, user sync and MetaDataExists.
Imports Evdavia.NET.Integration.Interfaces
Imports Evdavia.NET.Types
Imports Evdavia.NET.Functions.General
Imports ALDATA
Imports Microsoft.Win32
Imports System.IO
''' <summary>
''' Inheriting MarshalByRefObject means callers in another application domain reach this instance
''' through a proxy rather than a copy.
''' </summary>
<Serializable>
Public Class Integrator : Inherits MarshalByRefObject : Implements ISDKIntegrator : Implements ISyncUsers

    ''' <summary>
    ''' Role names given to CreateUser in _SyncUsers; the admin role is chosen only when the user's
    ''' name is also in the admin list.
    ''' </summary>
    Private Const SECURITY_ADMIN_ROLE As String = "Administrators"
    Private Const SECURITY_USER_ROLE As String = "Users"

    Private moLauncher As SDK.Launcher
#Region "Licensor Specifics"
    ''' <summary>
    ''' Set by the two-argument load overload; MetaDataExists also treats a non-Nothing assembly as
    ''' the sign that loading has happened.
    ''' </summary>
    Dim objLicensorAssembly As System.Reflection.Assembly
    Dim objLicensor As Interfaces.IIntegrator

    Private mstrTenantCode As String
    Private mstrRepositoryCode As String
    ''' <summary>
    ''' Defaults to "en" in the constructor and is copied to the component's CultureCode only during
    ''' loading, so set it before calling a load overload.
    ''' </summary>
    Private mstrLanguageCode As String

    Public Property TenantCode As String Implements ISDKIntegrator.TenantCode
        Get
            Return mstrTenantCode
        End Get
        Set(ByVal Value As String)
            mstrTenantCode = Value
        End Set
    End Property

    Public Property RepositoryCode As String Implements ISDKIntegrator.RepositoryCode
        Get
            Return mstrRepositoryCode
        End Get
        Set(ByVal Value As String)
            mstrRepositoryCode = Value
        End Set
    End Property

    Public Property LanguageCode As String Implements ISDKIntegrator.LanguageCode
        Get
            Return mstrLanguageCode
        End Get
        Set(ByVal Value As String)
            mstrLanguageCode = Value
        End Set
    End Property

    ''' <summary>
    ''' Explicit interface member kept private; the public Launcher property below exposes the same
    ''' object cast to its concrete type.
    ''' </summary>
    Private ReadOnly Property Launcher1 As ILauncher Implements ISDKIntegrator.Launcher
        Get
            Return moLauncher
        End Get
    End Property

    Public ReadOnly Property Launcher As SDK.Launcher
        Get
            Return CType(Launcher1, SDK.Launcher)
        End Get
    End Property

    ''' <summary>
    ''' Looks for LOAD.INI in the executing folder and reads Loader (the DLL file name, relative to
    ''' that folder) and LoaderClass (the type name) from its [Main] section. For example
    ''' Loader=Lic.dll resolves to the executing folder followed by \Lic.dll.
    ''' </summary>
    Public Sub LoadLicenseIntegrationLibrary() Implements ISDKIntegrator.LoadLicenseIntegrationLibrary
        Dim c As String
        Dim cc As String
        Dim d As String
        Dim objIni As CINIFile
        Dim s As String = AppPath.getExecutingPath()
        ' CorePath starts as the executing folder; the two-argument overload then replaces it with
        ' the DLL's folder.
        Me.mstrCorePath = AppPath.getExecutingPath()

        s &= "\LOAD.INI"

        If File.Exists(s) = True Then

            objIni = New CINIFile(s)

            c = CType(objIni.Item("Loader", "Main", ""), String)
            d = AppPath.getExecutingPath & "\" & c

            cc = CType(objIni.Item("LoaderClass", "Main", ""), String)

            ' Both settings are checked before the DLL's existence, so an incomplete INI file
            ' reports the missing setting rather than a missing file.
            If c <= "" Then _
                Throw New Exception("The Loader setting  has not been set in the [Main] section of the file " & s)

            If cc <= "" Then _
                Throw New Exception("The LoaderClass setting  has not been set in the [Main] section of the file " & s)

            If File.Exists(d) = True Then
                LoadLicenseIntegrationLibrary(d, cc)
            Else
                Throw New Exception("The Integration Loader DLL file {1} is missing".Replace("{1}", d))
            End If

            objIni = Nothing
        Else
            Throw New Exception("The file {1} is missing".Replace("{1}", s))
        End If
    End Sub

    ''' <summary>
    ''' Loads the assembly from the given file and creates IntegrationClassName through its
    ''' parameterless constructor. CreateInstance gives Nothing when the type is not found, which is
    ''' turned into the exception below; a type that does not implement IIntegrator fails in CType
    ''' instead.
    ''' </summary>
    Public Sub LoadLicenseIntegrationLibrary(ByVal AssemblyName As String, ByVal IntegrationClassName As String) Implements ISDKIntegrator.LoadLicenseIntegrationLibrary
        objLicensorAssembly = System.Reflection.Assembly.LoadFrom(AssemblyName)
        ' From here CorePath is the folder holding the component DLL.
        mstrCorePath = AppPath.StripPathFromFile(AssemblyName)

        objLicensor = CType(objLicensorAssembly.CreateInstance(IntegrationClassName), Interfaces.IIntegrator)
        Dim e As Exception

        If objLicensor Is Nothing Then
            Throw New Exception("Could not load " & IntegrationClassName & " from the assembly " & AssemblyName & ". Please make sure the class exists in the assembly")
        End If

        ' Session variables are only passed if AddSessionVariable has been called before loading;
        ' later ones reach the component through SetSessionVariablesOnIntegrationComponent.
        If Not SessionVariables Is Nothing Then
            objLicensor.SessionVariables = Me.SessionVariables
        End If

        objLicensor.CultureCode = LanguageCode

        ' The connection type comes from the component, so Validate2 passes after any load whose
        ' component reports a non-zero database type.
        DatabaseConnectionDetails.ConnectionType = objLicensor.DatabaseSystemType

        ' Only when the component reports built-in licensing are its licensing and feature-support
        ' objects pointed at the repository file; any exception here is swallowed so loading still
        ' completes.
        Try
            If (objLicensor.Licensing IsNot Nothing) AndAlso _
                (objLicensor.Licensing.UsesEvdaviaLicensing = True) Then
                objLicensor.Licensing.RepositoryConnectionString = _ConnectionString()
                objLicensor.FeautrueSupport.RepositoryConnectionString = _ConnectionString()

            End If
        Catch e
            'WOULD HAVE PROBABLY FAILED BECAUSE WE ARE USING A IOB APPLICATION NUMBER OF WE HAVE NO DEVICE U.A etc
        End Try

    End Sub

    ''' <summary>
    ''' Same steps as the parameterless overload but rooted at LoadPath; an empty LoadPath falls
    ''' back to the executing folder. For example LoadPath "D:\Host" with Loader=Lic.dll resolves to
    ''' "D:\Host\Lic.dll".
    ''' </summary>
    Public Sub LoadLicenseIntegrationLibrary(ByVal LoadPath As String) Implements ISDKIntegrator.LoadLicenseIntegrationLibrary

        If LoadPath.Length <= 0 Then LoadPath = AppPath.getExecutingPath

        Dim c As String
        Dim cc As String
        Dim d As String
        Dim objIni As CINIFile
        Dim s As String

        s = LoadPath & "\LOAD.INI"

        Me.mstrCorePath = LoadPath

        If File.Exists(s) = True Then

            objIni = New CINIFile(s)

            c = CType(objIni.Item("Loader", "Main", ""), String)
            d = LoadPath & "\" & c

            cc = CType(objIni.Item("LoaderClass", "Main", ""), String)

            If c <= "" Then _
                Throw New Exception("The Loader setting  has not been set in the [Main] section of the file " & s)

            If cc <= "" Then _
                Throw New Exception("The LoaderClass setting  has not been set in the [Main] section of the file " & s)

            If File.Exists(d) = True Then
                LoadLicenseIntegrationLibrary(d, cc)
            Else
                Throw New Exception("The Integration Loader DLL file {1} is missing".Replace("{1}", d))
            End If

            objIni = Nothing
        Else
            Throw New Exception("The file {1} is missing".Replace("{1}", s))
        End If

    End Sub
#End Region

    ''' <summary>
    ''' Holds the folder set by the most recent load; after a successful load it is the component
    ''' DLL's folder.
    ''' </summary>
    Private mstrCorePath As String
    Public ReadOnly Property CorePath() As String
        Get
            Return mstrCorePath
        End Get
    End Property

    Public Property Modules() As IModule Implements ISDKIntegrator.Modules
        Get
            Return Nothing
        End Get
        Set(ByVal Value As IModule)

        End Set
    End Property

#Region "Feature Support - Supported Methods"
    ''' <summary>
    ''' Each licence function pushes the current session variables first, so the component can
    ''' answer for the current session, then returns its value.
    ''' </summary>
    Public Function ReportManagerLicenses() As Integer Implements ISDKIntegrator.ReportManagerLicenses
        SetSessionVariablesOnIntegrationComponent()
        Return CInt(objLicensor.Licensing.ReportManagerLicenses)
    End Function

    'GeneratorLicenses - returns the number of datamart generators licensed
    Public Function GeneratorLicenses() As Integer Implements ISDKIntegrator.GeneratorLicenses
        SetSessionVariablesOnIntegrationComponent()
        Return CInt(objLicensor.Licensing.GeneratorLicenses)
    End Function

    'TrialMechanismDays - returns the number of days for as trial mechanism has expired
    Public Function TrialMechanismDays() As Integer Implements ISDKIntegrator.TrialMechanismDays
        SetSessionVariablesOnIntegrationComponent()
        Return CInt(objLicensor.Licensing.TrialMechanismDays)
    End Function

    'AdminToolLicense - returns True if the admin tool is licensed
    Public Function AdminToolLicense() As Boolean Implements ISDKIntegrator.AdminToolLicense
        SetSessionVariablesOnIntegrationComponent()

        ' With built-in licensing, a trial repository grants the admin tool outright; otherwise
        ' the repository's licence count decides. Without it the component answers directly.
        If objLicensor.Licensing.UsesEvdaviaLicensing Then
            If GetTrialLicensedFromSVD Then
                Return True
            Else
                Return GetAdministratorToolLicensedFromSVD()
            End If
        Else
            Return objLicensor.Licensing.AdministratorToolLicensed
        End If

    End Function

    ''' <summary>
    ''' Takes the highest std_licenses across all company rows; a NULL result maps to 0 and so to
    ''' False. For example rows holding 0 and 3 give 3, so the tool is licensed.
    ''' </summary>
    Private Function GetAdministratorToolLicensedFromSVD() As Boolean
        Dim mblnAdminToolis As Long
        Dim msPath As String
        Dim moData As CData
        msPath = _ConnectionString()
        moData = New CData(msPath)

        mblnAdminToolis = CLng(MapDBNull(moData.ExecuteScalar("SELECT MAX([std_licenses]) FROM [company];"), 0))
        Return mblnAdminToolis > 0
    End Function
    ''' <summary>
    ''' Reads the name of one company row and reports a trial only when it is exactly "TRIAL"; a
    ''' NULL maps to 0, which converts to "0" and is not a trial.
    ''' </summary>
    Private Function GetTrialLicensedFromSVD() As Boolean
        Dim msLic As String
        Dim msPath As String
        Dim moData As CData
        msPath = _ConnectionString()
        moData = New CData(msPath)

        msLic = CStr(MapDBNull(moData.ExecuteScalar("SELECT TOP 1 [name] FROM [company];"), 0))
        Return (msLic = "TRIAL")
    End Function

    ''' <summary>
    ''' Replaces only DBNull; a Nothing value passes through unchanged.
    ''' </summary>
    Private Function MapDBNull(ByVal Value As Object, ByVal MapValue As Object) As Object
        If IsDBNull(Value) Then Return MapValue
        Return Value
    End Function

    'OLAPLicense - returns the OLAP Manager License
    Public Function OLAPLicense() As Boolean Implements ISDKIntegrator.OLAPLicense
        SetSessionVariablesOnIntegrationComponent()
        Return objLicensor.Licensing.OLAPManagerLicensed
    End Function

    'ETLLicensed - returns TRUE if the ETL Manager is licensed
    Public Function ETLLicensed() As Boolean Implements ISDKIntegrator.ETLLicensed
        SetSessionVariablesOnIntegrationComponent()
        Return objLicensor.Licensing.ETLManagerLicensed
    End Function

    'ViewerLicenses - returns the number of report executions allowed
    Public Function ViewerLicenses() As Integer Implements ISDKIntegrator.ViewerLicenses
        SetSessionVariablesOnIntegrationComponent()
        Return CInt(objLicensor.Licensing.ViewerLicenses)
    End Function
#End Region

    Private mstrReportMaintenanceLevel As String = ""

    Public Property ReportMaintenanceLevel() As String
        Get
            Return mstrReportMaintenanceLevel
        End Get
        Set(ByVal Value As String)
            mstrReportMaintenanceLevel = Value
        End Set
    End Property

    ''' <summary>
    ''' Backed by mlngUserLevel, which starts at -1 until set.
    ''' </summary>
    Public Property UserLevel() As Long Implements ISDKIntegrator.UserLevel
        Get
            Return mlngUserLevel

        End Get
        Set(ByVal Value As Long)
            mlngUserLevel = Value

        End Set
    End Property
    ''' <summary>
    ''' Builds the launcher with a back-reference to this integrator, the debug settings, an empty
    ''' SystemUser and the default language code; the licensing component is not loaded here.
    ''' </summary>
    Public Sub New()
        If moLauncher Is Nothing Then
            moLauncher = New SDK.Launcher
            moLauncher.Parent = Me
        End If

        If Me.mobjDebugSettings Is Nothing Then
            Me.mobjDebugSettings = New SDK.Debug(Me)
        End If

        moSystemUser = New SystemUser

        mstrLanguageCode = "en"

    End Sub

    ''' <summary>
    ''' Pushes session variables, then returns the loaded component, or Nothing before a load
    ''' overload has run.
    ''' </summary>
    Public ReadOnly Property Specifics() As Interfaces.IIntegrator Implements ISDKIntegrator.Specifics
        Get
            SetSessionVariablesOnIntegrationComponent()
            Return objLicensor
        End Get
    End Property

    ''' <summary>
    ''' Checks run in order and the first failure throws: integration key, repository path, metadata
    ''' CAB name and file, templates CAB name and file. Both CAB files are looked for in the
    ''' executing folder, not in CorePath.
    ''' </summary>
    Public Sub Validate() Implements ISDKIntegrator.Validate

        SetSessionVariablesOnIntegrationComponent()

        If Specifics.Licensing.IntegrationKey() <= "" Then
            Throw New Exception("No integration key was returned by the method Licensing.IntegrationKey. Please return the Integration Key as supplied to you in this property")
        End If

        If Specifics.Repository.Path = "" Then
            Throw New Exception("No repository path has been specified. Please implement the Repository.Path Method")
        End If

        If Specifics.Repository.MetaDataCAB = "" Then
            Throw New Exception("No CAB Metadata file has been specified. Please implement the Repository.MetaDataCAB method.")
        End If

        If Not File.Exists(AppPath.getExecutingPath & "\" & Specifics.Repository.MetaDataCAB) Then
            Throw New Exception(Specifics.Repository.MetaDataCAB & " returned by .Repository.MetaDataCAB does not exist in the folder " & AppPath.getExecutingPath)
        End If

        If Specifics.Repository.TemplatesCAB = "" Then
            Throw New Exception("No CAB Templates file has been specified. Please implement the Repository.TemplatesCAB method.")
        End If

        If Not File.Exists(AppPath.getExecutingPath & "\" & Specifics.Repository.TemplatesCAB) Then
            Throw New Exception(Specifics.Repository.TemplatesCAB & " returned by .Repository.TemplatesCAB does not exist in the folder " & AppPath.getExecutingPath)
        End If

    End Sub
    ''' <summary>
    ''' A ConnectionType of 0 is treated as unset; loading normally copies a value from the
    ''' component.
    ''' </summary>
    Public Sub Validate2()
        'Validate stage
        If DatabaseConnectionDetails.ConnectionType = 0 Then
            Throw New Exception("Please set the properties of the DatabaseConnectionDetails object with the details of your database.")
        End If

    End Sub


    ''' <summary>
    ''' Reading this property also pushes session variables onto the component when one is loaded.
    ''' </summary>
    Public Property DatabaseConnectionDetails() As DatabaseConnection
        Get
            SetSessionVariablesOnIntegrationComponent()
            Return moDatabaseConnectionDetails
        End Get
        Set(ByVal Value As DatabaseConnection)
            moDatabaseConnectionDetails = Value

        End Set

    End Property
    ''' <summary>
    ''' One backing field serves both the public property and the interface property; the interface
    ''' setter casts to DatabaseConnection, so any other IDatabaseConnection implementation throws
    ''' InvalidCastException.
    ''' </summary>
    Private moDatabaseConnectionDetails As New DatabaseConnection
    Private Property DatabaseConnectionDetails1 As Interfaces.IDatabaseConnection Implements ISDKIntegrator.DatabaseConnectionDetails
        Get
            Return moDatabaseConnectionDetails
        End Get
        Set(ByVal Value As IDatabaseConnection)
            moDatabaseConnectionDetails = CType(Value, DatabaseConnection)
        End Set
    End Property

    ''' <summary>
    ''' Same pattern as DatabaseConnectionDetails: the public property and the private interface
    ''' member share moSystemUser, and the interface setter requires a SystemUser instance.
    ''' </summary>
    Public Property SystemUser As SystemUser
        Get
            Return CType(SystemUser1, SystemUser)
        End Get
        Set(value As SystemUser)
            SystemUser1 = value
        End Set
    End Property
    Private moSystemUser As SystemUser

    Private Property SystemUser1 As Interfaces.ISystemUser Implements ISDKIntegrator.SystemUser
        Get
            Return moSystemUser
        End Get
        Set(value As ISystemUser)
            moSystemUser = CType(value, SystemUser)
        End Set
    End Property

    Private mlngUserLevel As Long = -1

    ''' <summary>
    ''' Created on first access and then reused for the life of this integrator.
    ''' </summary>
    Private moAppIcons As AppIconsCOMInterop
    Public ReadOnly Property AppIconsCOM() As Evdavia.NET.Integration.SDK.AppIconsCOMInterop
        Get
            If moAppIcons Is Nothing Then
                moAppIcons = New AppIconsCOMInterop(Me)
            End If
            Return moAppIcons

        End Get
    End Property
    ''' <summary>
    ''' Lazily created once and reused, like AppIconsCOM.
    ''' </summary>
    Private moEventControl As EventControl
    Public ReadOnly Property EventControl() As IEventControl Implements ISDKIntegrator.EventControl
        Get
            If moEventControl Is Nothing Then
                moEventControl = New EventControl(Me)
            End If
            Return moEventControl

        End Get
    End Property

    ''' <summary>
    ''' The three overloads all funnel into _SyncUsers; missing password and tenant arguments become
    ''' empty strings there.
    ''' </summary>
    Public Function SyncUsers(ByVal UserList() As String, ByVal AdminList() As String) As Boolean Implements ISyncUsers.SyncUsers
        Return _SyncUsers(UserList, AdminList)
    End Function

    Public Function SyncUsers(ByVal UserList() As String, ByVal AdminList() As String, ByVal PasswordDefault As String) As Boolean Implements ISyncUsers.SyncUsers
        Return _SyncUsers(UserList, AdminList, PasswordDefault)
    End Function

    Public Function SyncUsers(ByVal UserList() As String, ByVal AdminList() As String, ByVal PasswordDefault As String, ByVal TenantCode As String) As Boolean Implements ISyncUsers.SyncUsers
        Return _SyncUsers(UserList, AdminList, PasswordDefault, TenantCode)
    End Function

    ''' <summary>
    ''' Ensures the metadata exists, opens the security store on the repository file, creates the
    ''' tenant when one is given and then adds each listed user that does not already exist.
    ''' Existing users are left unchanged and users not in the list are not removed. Returns True
    ''' whenever no exception occurs, including for an empty or Nothing user list.
    ''' </summary>
    Private Function _SyncUsers(ByVal UserList() As String, ByVal AdminList() As String, Optional PasswordDefault As String = "", Optional ByVal TenantCode As String = "") As Boolean
        Dim mblnResult As Boolean
        Dim i As Long
        Dim mlngAdminIsCreate As Long
        Dim moSec As Evdavia.NET.Security.SecurityManager
        Dim mvarUsers() As String

        mblnResult = False
        Me.Launcher.EnsureMetaDataExists()
        moSec = New Evdavia.NET.Security.SecurityManager(Specifics.Repository.Path & "\evdavia.svd")
        If Not String.IsNullOrEmpty(TenantCode) Then
            moSec.EnsureTenant(TenantCode)
        End If
        If Me.Get1DArrayCount(UserList) > 0 Then
            ' Existing names are fetched once before the loop, so a name repeated in UserList is
            ' passed to CreateUser each time it appears.
            mvarUsers = moSec.GetUserNames(TenantCode)
            For i = LBound(UserList) To UBound(UserList)
                If Not Me.IsIn(mvarUsers, UserList(CInt(i))) Then

                    ' Example: UserList {"ann","bob"}, AdminList {"bob"} and existing users
                    ' {"ann"} create only bob, in the Administrators role. Matching is exact, so
                    ' "Bob" in AdminList would not make bob an admin.
                    mlngAdminIsCreate = moSec.CreateUser(UserList(CInt(i)), CStr(IIf(Me.IsIn(AdminList, UserList(CInt(i))), SECURITY_ADMIN_ROLE, SECURITY_USER_ROLE)), PasswordDefault, TenantCode)
                End If
            Next
        End If
        moSec = Nothing
        mblnResult = True
        Return mblnResult
    End Function
    ''' <summary>
    ''' Reads TrialDays from HKEY_CURRENT_USER\SOFTWARE\&lt;partner&gt;\&lt;product&gt;\Version
    ''' &lt;version&gt;, built from the component's settings. A missing key or a non-numeric value
    ''' gives -1; a numeric string is converted with CLng, so "3.6" becomes 4.
    ''' </summary>
    Public Function TrialDaysRemaining() As Long
        Dim mstrData As String
        mstrData = RegValue(Microsoft.Win32.RegistryHive.CurrentUser, "SOFTWARE\" & Specifics.Licensing.IntegrationPartner & "\" & Specifics.WhiteLabelling.ProductName & "\Version " & Specifics.WhiteLabelling.IntegratedProductVersion, "TrialDays")
        If IsNumeric(mstrData) Then
            TrialDaysRemaining = CLng(mstrData)
        Else
            TrialDaysRemaining = -1
        End If
    End Function

    ''' <summary>
    ''' A non-array argument gives False. Array.IndexOf reports a miss as the lower bound minus one
    ''' (-1 for zero-based arrays) and compares with Equals, so string matching is case-sensitive.
    ''' </summary>
    Private Function IsIn(ByRef ArrayObject As Object, ByRef ElementObject As Object) As Boolean
        ' returns TRUE if ElementObject is in ArrayObject
        If IsArray(ArrayObject) = False Then
            Return False
        End If
        If Array.IndexOf(CType(ArrayObject, System.Array), ElementObject) = LBound(CType(ArrayObject, System.Array)) - 1 Then
            Return False
        End If
        Return True

    End Function
    ''' <summary>
    ''' Count is UBound - LBound + 1, for example 3 for bounds 0 to 2 and 0 for an empty array; a
    ''' non-array, including Nothing, gives 0.
    ''' </summary>
    Private Function Get1DArrayCount(ByRef ArrayObject As Object) As Integer
        ' returns the number of elements in ArrayObject
        If IsArray(ArrayObject) = False Then
            Return 0
        End If
        Return UBound(CType(ArrayObject, System.Array)) - LBound(CType(ArrayObject, System.Array)) + 1
    End Function
    ''' <summary>
    ''' Creates the dictionary on first use and replaces any variable with the same name, so the
    ''' last value wins. Keys use the default comparer and are therefore case-sensitive. The
    ''' component only sees the change on the next call that pushes session variables.
    ''' </summary>
    Public Sub AddSessionVariable(ByVal Name As String, ByVal Value As String, ByVal IncludeInSystemVariables As Boolean)
        Dim objExisting As Interfaces.SessionVariable
        Dim objSV As Interfaces.SessionVariable
        objSV = New Interfaces.SessionVariable(Name, Value, IncludeInSystemVariables)
        If mclnSessionVariables Is Nothing Then
            mclnSessionVariables = New Dictionary(Of String, Interfaces.ISessionVariable)
        End If
        If mclnSessionVariables.TryGetValue(Name, objExisting) = True Then
            mclnSessionVariables.Remove(Name)
        End If
        mclnSessionVariables.Add(Name, objSV)
        objSV = Nothing
    End Sub
    ''' <summary>
    ''' Nothing until AddSessionVariable has been called at least once.
    ''' </summary>
    Public ReadOnly Property SessionVariables As Dictionary(Of String, ISessionVariable) Implements ISDKIntegrator.SessionVariables
        Get
            Return mclnSessionVariables
        End Get
    End Property
    Private mclnSessionVariables As Dictionary(Of String, ISessionVariable)

    ''' <summary>
    ''' Hands the current dictionary, possibly Nothing, to the component; before loading it does
    ''' nothing.
    ''' </summary>
    Private Sub SetSessionVariablesOnIntegrationComponent()
        If objLicensor IsNot Nothing Then objLicensor.SessionVariables = mclnSessionVariables
    End Sub

    ''' <summary>
    ''' Uses the processor ID and falls back to the computer name if that throws; if the fallback
    ''' also fails, its exception is thrown.
    ''' </summary>
    ReadOnly Property MachineKey() As String
        Get
            Try
                Return MachineIdentifier.GetProcessorID()
            Catch e As Exception
                Try
                    Return My.Computer.Name
                Catch e1 As Exception
                    Throw e1
                End Try

            End Try
        End Get

    End Property
    ''' <summary>
    ''' The assembly check comes first so Specifics is not touched before loading; AndAlso then
    ''' checks for the repository file.
    ''' </summary>
    Public ReadOnly Property MetaDataExists As Boolean
        Get
            Return (Not Me.objLicensorAssembly Is Nothing) AndAlso File.Exists(Specifics.Repository.Path & "\evdavia.svd")

        End Get
    End Property

    Public ReadOnly Property IsSecurityOn() As Boolean
        Get
            ' The launcher is only asked when the metadata file exists.
            Return MetaDataExists AndAlso moLauncher.IsSecurityOn
        End Get
    End Property
    ''' <summary>
    ''' Created in the constructor, so it is never Nothing for a constructed integrator.
    ''' </summary>
    Public ReadOnly Property DebugSettings1() As IDebugSettings Implements ISDKIntegrator.DebugSettings
        Get
            Return mobjDebugSettings

        End Get

    End Property
    Public ReadOnly Property DebugSettings As SDK.Debug
        Get
            Return CType(DebugSettings1, SDK.Debug)
        End Get
    End Property

    Private mobjDebugSettings As SDK.Debug
    Private mobjSplash As SplashScreen
    ''' <summary>
    ''' Returns Nothing when the component disables the splash screen; otherwise the same cached
    ''' instance is returned on every call.
    ''' </summary>
    Public ReadOnly Property SplashScreen As Evdavia.NET.Integration.Interfaces.ISplashScreen Implements Interfaces.ISDKIntegrator.SplashScreen
        Get
            If Specifics.WhiteLabelling.SplashScreenEnabled Then
                ' ensure that any one instance can only get displayed once, unless a new instance is invoked
                If mobjSplash Is Nothing Then
                    mobjSplash = New SplashScreen(Specifics.WhiteLabelling.SplashScreenImage)
                End If

                Return mobjSplash
            End If
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Points to the same evdavia.svd file that SecurityManager and MetaDataExists use in the
    ''' repository path.
    ''' </summary>
    Private Function _ConnectionString() As String
        ' Built on each call from Specifics, so the current repository path is always used; the
        ' password token in the template is then substituted with Replace before the string is
        ' returned.
        Dim mstrResult As String
        mstrResult = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & Specifics.Repository.Path & "\evdavia.svd;Jet OLEDB:Database Password=@@SVD_PASSWORD@@;"
        mstrResult = mstrResult.Replace("@@SVD_PASSWORD@@", "<SVD_PASSWORD>") ' Must overwrite the password

        _ConnectionString = mstrResult
    End Function
#Region "Register Key"
    '****************************************************************
    ' Procedure Purpose: RegValue - Returns a value from the registry
    ' Inputs: Hive: The hive to obtain the value from
    '             Key: The subkey to use (delimit multiple subkeys with backslashes)
    '             ValueName: The name of the value to retrieve
    '         [ErrInfo]: Additional error information will be copied here
    ' Returns: The desired registry value if successful, otherwise a zero length string
    '****************************************************************
    Private Function RegValue(ByVal Hive As Microsoft.Win32.RegistryHive, ByVal Key As String, ByVal ValueName As String, Optional ByRef ErrInfo As String = "") As String
        ' Returns the value as a string and reports problems through ErrInfo instead of throwing;
        ' the subkey is opened read-only because OpenSubKey is called without a writable flag.
        Dim objRk As Microsoft.Win32.RegistryKey
        Dim objRk2 As Microsoft.Win32.RegistryKey
        Dim objRv As String

        ' Maps the RegistryHive value to the matching base key.
        Select Case Hive
            Case Microsoft.Win32.RegistryHive.ClassesRoot
                objRk = Microsoft.Win32.Registry.ClassesRoot
            Case Microsoft.Win32.RegistryHive.CurrentConfig
                objRk = Microsoft.Win32.Registry.CurrentConfig
            Case Microsoft.Win32.RegistryHive.CurrentUser
                objRk = Microsoft.Win32.Registry.CurrentUser
            Case Microsoft.Win32.RegistryHive.DynData
                objRk = Microsoft.Win32.Registry.DynData
            Case Microsoft.Win32.RegistryHive.LocalMachine
                objRk = Microsoft.Win32.Registry.LocalMachine
            Case Microsoft.Win32.RegistryHive.PerformanceData
                objRk = Microsoft.Win32.Registry.PerformanceData
            Case Microsoft.Win32.RegistryHive.Users
                objRk = Microsoft.Win32.Registry.Users

        End Select

        Try
            ' OpenSubKey returns Nothing for a missing subkey, which leaves objRv empty.
            objRk2 = objRk.OpenSubKey(Key)
            If Not objRk2 Is Nothing Then
                ' GetValue returns Nothing for a missing value name.
                objRv = CStr(objRk2.GetValue(ValueName))

            End If

        Catch ex As Exception
            ErrInfo = ex.Message

        Finally
            ' A Nothing string compares equal to "" in VB, so a missing key or value sets ErrInfo
            ' when no exception message is already there.
            If ErrInfo = "" And objRv = "" Then
                ErrInfo = "No value found for requested registry key"

            End If
        End Try

        Return objRv

    End Function

#End Region

    ''' <summary>
    ''' The three resource properties all call GetResourceOverriders, differing only in the type
    ''' string passed.
    ''' </summary>
    Public ReadOnly Property ErrorMessagesResourceOverriders() As Object Implements Interfaces.ISDKIntegrator.ErrorMessagesResourceOverriders
        Get
            Return GetResourceOverriders("ERRORS")
        End Get
    End Property

    Public ReadOnly Property LabelResourceOverriders() As Object Implements ISDKIntegrator.LabelResourceOverriders
        Get

            Return GetResourceOverriders("LABELS")
        End Get
    End Property

    Public ReadOnly Property PromptResourceOverriders() As Object Implements ISDKIntegrator.PromptResourceOverriders
        Get

            Return GetResourceOverriders("PROMPTS")
        End Get
    End Property

    ''' <summary>
    ''' Taken straight from the component's white-labelling settings on every call.
    ''' </summary>
    Public ReadOnly Property UseResourceOverriders() As Boolean Implements ISDKIntegrator.UseResourceOverriders
        Get
            Return Me.Specifics.WhiteLabelling.UseResourceOverriders
        End Get
    End Property

    ' Type can be PROMPTS, LABELS or ERRORS
    Private Function GetResourceOverriders(ByVal Type As String) As String(,)
        ' Result layout: row 0 holds resource keys and row 1 their strings, one column per
        ' override. For example two overrides give a 2 x 2 array with key1 in (0,0) and string1 in
        ' (1,0).
        Dim objArray As String(,)
        Dim objResources As String(,) = New String(0, 0) {}
        ' Fallback 2 x 1 array of empty strings, returned when overrides are off or the component
        ' returns no collection.
        objArray = New String(1, 0) {}
        Dim objROL As ResourceOverrideCollection = Nothing

        objArray(0, 0) = ""
        objArray(1, 0) = ""

        If Me.UseResourceOverriders Then
            If Type = "LABELS" Then
                objROL = (Specifics.WhiteLabelling.LabelResourceOverriders)
            ElseIf Type = "ERRORS" Then
                objROL = (Specifics.WhiteLabelling.ErrorMessagesResourceOverriders)
            ElseIf Type = "PROMPTS" Then
                objROL = (Specifics.WhiteLabelling.PromptResourceOverriders)
            Else
                ' An unknown type only throws when overrides are enabled; with them disabled any
                ' type returns the fallback array.
                Throw New Exception(String.Format("Invalid Resource Overrider requested : {0}", Type))
            End If


            If Not objROL Is Nothing Then
                ' transfer to the resource string format
                If objROL.Count > 0 Then
                    ' Resized to two rows by Count columns; an empty collection skips this and
                    ' leaves the initial 1 x 1 array, whose single element is Nothing.
                    ReDim objResources(1, objROL.Count - 1)
                    Dim z As Integer = 0
                    For Each objRO As ResourceOverrider In objROL
                        objResources(0, z) = objRO.ResourceKey
                        objResources(1, z) = objRO.ResourceString
                        z += 1
                    Next

                End If

            End If
        End If

        ' objROL is Nothing both when overrides are disabled and when the component returned no
        ' collection, so both cases give the fallback array.
        If objROL Is Nothing Then
            Return objArray
        Else
            Return objResources
        End If


    End Function

End Class
