Imports Evdavia.NET.Types
Imports ALDATA
Imports System.ComponentModel
Imports System.Data.Common
Imports System.Text.RegularExpressions
Imports Evdavia.NET.Functions.General
Imports Evdavia.NET.Integration.Interfaces
Imports Evdavia.NET.Security

''' <summary>
''' Inherits MarshalByRefObject, so callers in another AppDomain work with a proxy to this
''' instance rather than a copy.
''' </summary>
<Serializable()> _
Public Class Launcher
    Inherits MarshalByRefObject
    Implements ILauncher


#Region " Constructor "

    ''' <summary>
    ''' Constructor
    ''' </summary>
    ''' <remarks></remarks>
    Sub New()

    End Sub

#End Region

#Region " LauncherProperty "

    ''' <summary>
    ''' AppCode is sent as the -APP switch when launching the security manager.
    ''' </summary>
    Private AppCode As String = "BICORE"

    ''' <summary>
    ''' Every launch reads its settings through this parent, so it must be set before any Launch
    ''' method is called.
    ''' </summary>
    Private moParent As Integrator

    Friend Property Parent() As Integrator
        Get
            Return moParent
        End Get
        Set(ByVal value As Integrator)
            moParent = value
        End Set
    End Property

#End Region

#Region " Evdavia.NET Integration SDK Methods & Properties: Modern Approach "

    ''' <summary>
    ''' Every "-" inside the -J block is replaced by this token, so values that contain dashes
    ''' reach the engine with "[__]" in their place.
    ''' </summary>
    Const CMD_LINE_DASH_SUBSTITUTION As String = "[__]"

    Private Const ENGINE_EXE As String = "BICore"

    ''' <summary>
    ''' This method will launch the EVDAVIA.NET Report Manager Module
    ''' </summary>
    ''' <remarks></remarks>
    Public Function LaunchReportManager() As Integer

        ' When the event does not return Continue, nothing is launched and 0 is returned.
        If Parent.Specifics.AppEvents.BeforeReportManagerLaunch(False, Me._ConnectionString, Me.IntegratedDatabaseConnectionString) = ContinuationAction.Continue _
        Then Return ShellBIModule("RMNG", WaitUntilComplete:=False, EnforceLaunchAssertions:=True)

    End Function


    ''' <summary>
    ''' This method will launch the EVDAVIA.NET Administrator Tool Module
    ''' </summary>
    ''' <remarks></remarks>
    Public Function LaunchAdministratorTool() As Integer

        If Parent.Specifics.AppEvents.BeforeAdministratorToolLaunch(False, Me._ConnectionString, Me.IntegratedDatabaseConnectionString) = ContinuationAction.Continue _
       Then Return ShellBIModule("ADMIN", WaitUntilComplete:=False, EnforceLaunchAssertions:=True)

    End Function

    ''' <summary>
    ''' This method will launch the EVDAVIA.NET Community Module
    ''' </summary>
    ''' <remarks></remarks>
    Public Function LaunchCommunity() As Integer

        If Parent.Specifics.FeautrueSupport.Community Then
            Return ShellBIModule("COMM", WaitUntilComplete:=False, EnforceLaunchAssertions:=True)
        Else
            Throw New Exception("Community module is not supported by " + Parent.Specifics.WhiteLabelling.ProductName)
        End If

    End Function

    ''' <summary>
    ''' This method will launch the EVDAVIA.NET OLAP Manager Module
    ''' </summary>
    ''' <remarks></remarks>
    Public Function LaunchOLAPManager() As Integer

        If Parent.Specifics.FeautrueSupport.OLAP Then

            ' Any one of these is enough: an OLAP licence, a trial period above zero days, or
            ' the use of Evdavia licensing.
            If Parent.OLAPLicense() Or Parent.Specifics.Licensing.TrialMechanismDays > 0 Or Parent.Specifics.Licensing.UsesEvdaviaLicensing Then
                If Parent.Specifics.AppEvents.BeforeOLAPManagerLaunch(False, Me._ConnectionString, Me.IntegratedDatabaseConnectionString) = ContinuationAction.Continue Then
                    Return ShellBIModule("OLAP", WaitUntilComplete:=False, EnforceLaunchAssertions:=True)
                End If
            Else
                Throw New Exception(Parent.Specifics.WhiteLabelling.OLAPManagerAlias & " not licensed")
            End If

        Else
            Throw New Exception(Parent.Specifics.WhiteLabelling.OLAPManagerAlias & " is not supported by " + Parent.Specifics.WhiteLabelling.ProductName)
        End If

    End Function

    ''' <summary>
    ''' This method will launch the EVDAVIA.NET ETL Manager Module
    ''' </summary>
    ''' <remarks></remarks>
    Public Function LaunchETLManager() As Integer

        If Parent.Specifics.FeautrueSupport.ETL Then

            If Parent.ETLLicensed() Or Parent.Specifics.Licensing.TrialMechanismDays > 0 Or Parent.Specifics.Licensing.UsesEvdaviaLicensing Then
                If Parent.Specifics.AppEvents.BeforeOLAPManagerLaunch(False, Me._ConnectionString, Me.IntegratedDatabaseConnectionString) = ContinuationAction.Continue Then
                    Return ShellBIModule("ETL", WaitUntilComplete:=False, EnforceLaunchAssertions:=True)
                End If
            Else
                Throw New Exception(Parent.Specifics.WhiteLabelling.ETLManagerAlias & " not licensed")
            End If

        Else
            Throw New Exception(Parent.Specifics.WhiteLabelling.ETLManagerAlias & " is not supported by " + Parent.Specifics.WhiteLabelling.ProductName)
        End If

    End Function

    ''' <summary>
    ''' This method will launch the report viewer by passing the bridge configuration
    ''' parameters into the report viewer such as Catalogs, Servers, Authentication
    ''' details, branding information and so on
    ''' </summary>
    ''' <remarks></remarks>
    Public Function LaunchViewer() As Integer
        ' The metadata is ensured first because CreateRequiredIntegratedEntities needs the
        ' repository to resolve the integrated connection string.
        EnsureMetaDataExists()

        CreateRequiredIntegratedEntities()

        Dim lngProcessID As Long

        If Parent.Specifics.AppEvents.BeforeReportViewerLaunch(False, Me._ConnectionString, Me.IntegratedDatabaseConnectionString) = ContinuationAction.Continue Then

            ' Made by name: the viewer's library references this one, so this one can't reference it.
            Dim wrkLob As Object = CreateObject("Evdavia.NET.WinUI.ReportViewer")

            ' Each report picked in the viewer is run through the engine with the -R switch.
            Dim evtSelected As Reflection.EventInfo = wrkLob.GetType().GetEvent("ReportSelected")
            Dim runReportHandler As Action(Of Long) = AddressOf RunReport
            evtSelected.AddEventHandler(wrkLob, [Delegate].CreateDelegate(evtSelected.EventHandlerType, runReportHandler.Target, runReportHandler.Method))
            With wrkLob
                .CultureCode = Parent.LanguageCode
                .TenantCode = Parent.TenantCode
                .SystemUser = Parent.SystemUser.User
                ' The viewer is told only whether any row mask exists, not what the masks are.
                .RowMaskingApplied = RowMaskString > ""

                If Not Parent.SessionVariables Is Nothing Then
                    For Each SessionVariable As ISessionVariable In Parent.SessionVariables.Values
                        .AddSessionVariable(SessionVariable.Name, SessionVariable.Value)
                    Next
                End If

            End With
            ' Show is modeless and returns immediately, so this function returns while the
            ' viewer is still open.
            wrkLob.Show()
            wrkLob = Nothing

            If lngProcessID > 0 Then Return -1

        End If

    End Function
    Private Function RunReport(ByVal lngRepId As Long) As Long
        Return ShellBIModule("-R" & lngRepId, False, True)
    End Function


    ''' <summary>
    ''' This method will launch the TopCat/EvdaviaLM (Locksmith) Module
    ''' </summary>
    ''' <remarks></remarks>
    Public Function LaunchLicenseManager() As Integer

        If Parent.Specifics.AppEvents.BeforeLicenseManagerLaunch(False, Me._ConnectionString, Me.IntegratedDatabaseConnectionString) = ContinuationAction.Continue Then

            '================================================================================================
            'Control launching of a new SERIALIZE as opposed to a TOPCAT launch
            '================================================================================================
            If Me.Parent.Specifics.Licensing.UsesEvdaviaLicensing Then
                ' The serialise module runs elevated through the helper exe. It skips
                ' assertions, so no system user needs to be set.
                Return ShellBIModule("SERIALISE", WaitUntilComplete:=False, EnforceLaunchAssertions:=False, ElevateProcessToAdmin:=True)
            Else
                Return ShellBIModule("LICMAN", WaitUntilComplete:=False, EnforceLaunchAssertions:=False)
            End If
        End If

    End Function


    ''' <summary>
    ''' Launch the passed report
    ''' </summary>
    ''' <param name="ReportID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function LaunchReport(ByVal ReportID As Long) As Integer
        Return ShellBIModule("-R" & ReportID.ToString, False, True)
    End Function

    ''' <summary>
    ''' Launch the passed report in an unattended mode
    ''' </summary>
    ''' <param name="ReportID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function LaunchReportUnattended(ByVal ReportID As Long) As Integer
        Return ShellBIModule("-RU" & ReportID.ToString, False, True)
    End Function


    ''' <summary>
    ''' Used when no override exe is passed. GetEngineEXEPath supplies the folder.
    ''' </summary>
    Private ReadOnly Property GetEngineEXE() As String
        Get
            Return "BICore.exe"
        End Get
    End Property

    Private ReadOnly Property GetEngineEXEPath() As String
        Get
            ' CorePath is expected without a trailing backslash, because one is appended here.
            Return Parent.CorePath + "\"
        End Get
    End Property

    Private ReadOnly Property GetEngineEXEWithPath() As String
        Get
            Return GetEngineEXEPath() + GetEngineEXE()
        End Get
    End Property

    Private ReadOnly Property GetPLELEVATEEXEWithPath() As String
        Get
            Return GetEngineEXEPath() + "plelevate.exe"
        End Get
    End Property


    Private Function BuildSessionVariableCommandLine() As String

        '''''''''''''''''''''''''' Always pass tenantcode ''''''''''''''''''''''''''''''''
        If Parent.Specifics.FeautrueSupport.Tenanting Then
            '' Pass in @TENANTCODE@ as before
            Return "-J{@TENANTCODE@=" + Parent.TenantCode + "} "
        Else
            Return ""
        End If

    End Function

    ''' <summary>
    ''' Central and reusable method for launching a module of the Information Management Solution
    ''' </summary>
    ''' <param name="ModuleCode">The specific module that should be launched</param>
    ''' <param name="WaitUntilComplete">Indicates whether or not this method should not return until the process is closed</param>
    ''' <param name="EnforceLaunchAssertions">Indicates whether or not launch assertions should be enforced along bridge user property settings</param>
    ''' <returns>The Process ID for the process started through this launcher</returns>
    ''' <remarks></remarks>
    Private Function ShellBIModule(ByVal ModuleCode As String, ByVal WaitUntilComplete As Boolean, ByVal EnforceLaunchAssertions As Boolean _
                                   , Optional ByVal ShowCommand As Boolean = False, Optional ByVal DontLaunchJustGetCommand As Boolean = False _
                                   , Optional ByVal ElevateProcessToAdmin As Boolean = False _
                                   , Optional ByVal OverRideCoreEXE As String = "") As Long

        '' Ensure that the required integrated entities exist before launching the module
        CreateRequiredIntegratedEntities()

        Return LaunchBICore(ModuleCode, WaitUntilComplete, EnforceLaunchAssertions, ShowCommand, DontLaunchJustGetCommand, ElevateProcessToAdmin, OverRideCoreEXE)

    End Function

    Private mstrLastLaunchCommand As String

    ''' <summary>
    ''' Central and reusable method for launching a module of the Information Management Solution
    ''' </summary>
    ''' <param name="ModuleCode">The specific module that should be launched</param>
    ''' <param name="WaitUntilComplete">Indicates whether or not this method should not return until the process is closed</param>
    ''' <param name="EnforceLaunchAssertions">Indicates whether or not launch assertions should be enforced along bridge user property settings</param>
    ''' <returns>The Process ID for the process started through this launcher</returns>
    ''' <remarks></remarks>
    Private Function LaunchBICore(ByVal ModuleCode As String, ByVal WaitUntilComplete As Boolean, ByVal EnforceLaunchAssertions As Boolean _
                           , Optional ByVal ShowCommand As Boolean = False, Optional ByVal DontLaunchJustGetCommand As Boolean = False _
                           , Optional ByVal ElevateProcessToAdmin As Boolean = False _
                           , Optional ByVal OverRideCoreEXE As String = "") As Long


        Dim ProcessID As Integer

        Dim Command As String = ""
        Dim DoNotLauchButDisplayToUser As Boolean
        ' -1 means "not set". The checks below treat any other value as set.
        Dim UserLevel As Long = -1
        Dim ActualCoreEXE As String

        ' The allowed user security levels.
        Dim lcolModuleOptions() As Long = New Long() {1, 2, 3, 4, 5}

        ' The allowed report maintenance levels.
        Dim arrTmp() As String = New String() {"V", "F", "N"}

        ' Command always starts with a space followed by the module code. For example " RMNG
        ' -IU1 -73 -8F -J{...}".
        Command = Command & " " & ModuleCode 'new syntax

        If Parent.SystemUser.User > "" Then
            Command = Command & " -I" & Parent.SystemUser.User
            If Parent.SystemUser.Password > "" Then
                ' The password is sent scrambled, and only when a user name is also set.
                Command = Command & " -E" & StringScrambler.Scramble(Parent.SystemUser.Password, "<scramble-key>", False)
            End If
        Else
            If EnforceLaunchAssertions Then
                Throw New Exception("Property [Integrator." + "SystemUser.User] must be set to before launching the application.")
            End If
        End If
        If Parent.Specifics.FeautrueSupport.UseUserLevelSecurityMode Then
            UserLevel = Parent.UserLevel
            If UserLevel <> -1 Then
                If EnforceLaunchAssertions Then
                    ' A UserLevel outside 1 to 5 is rejected only when assertions are
                    ' enforced. Otherwise any value other than -1 is passed as -7.
                    If Not IsIn(lcolModuleOptions, UserLevel) Then
                        Throw New Exception("Property [Integrator." + "UserLevel] must be set to a value of either 1, 2, 3, 4 or 5.")
                    End If
                End If
                Command = Command & " -7" & UserLevel
            Else
                If EnforceLaunchAssertions Then
                    Throw New Exception("[Integrator." + "UserLevel] property must be set to a value of either 1, 2, 3, 4 or 5 since the bridge component indicates that User Level Security model is to be used.")
                End If
            End If
        Else
            UserLevel = Parent.UserLevel
            If UserLevel <> -1 Then
                ' This throws even when EnforceLaunchAssertions is False: setting a level
                ' while user level security is off always blocks the launch.
                Throw New Exception("The bridge component's FeautrueSupport.UseUserLevelSecurityMode property indicates that User Level Security is not to be supported however the [Integrator.UserLevel] has been set.")
            End If
        End If
        If Parent.Specifics.FeautrueSupport.UseReportMaintenanceLevels Then
            If EnforceLaunchAssertions Then
                If Not IsIn(arrTmp, Parent.ReportMaintenanceLevel) Then
                    Throw New Exception("Property [Integrator." + "ReportMaintenanceLevel] must be set to a value of either V, F or N since the bridge component indicates that Report Maintenance Levels must be used.")
                End If
            End If
            ' When assertions are not enforced, an empty level is simply left off the command.
            If Parent.ReportMaintenanceLevel <> "" Then
                Command = Command & " -8" & Parent.ReportMaintenanceLevel
            End If
        Else
            If Parent.ReportMaintenanceLevel <> "" Then
                ' Like the user level check, this throws whatever EnforceLaunchAssertions is.
                Throw New Exception("The bridge component's FeautrueSupport.ReportMaintenanceLevel property indicates that Report Maintenance Level's are not to be supported however the [Integrator." + "ReportMaintenanceLevel ] property has been set.")
            End If
        End If


        Dim ROWMASK As String = Me.RowMaskString


        ' The -9 block is also outside the dash substitution. With one mask it looks like "
        ' -9{ROWMASK:Sales.Region}{condition}".
        If ROWMASK > "" Then Command = Command & " -9" & ROWMASK


        Dim DBType As Int64 = CInt(Parent.DatabaseConnectionDetails.ConnectionType)


        Dim vDBDetails As String = ""

        If Parent.TenantCode > "" Then
            vDBDetails = vDBDetails & "{TENANT_CODE=" & Parent.TenantCode & "}"
        End If

        If Parent.RepositoryCode > "" Then
            vDBDetails = vDBDetails & "{REPOSCODE=" & Parent.RepositoryCode & "}"
        End If

        ' A ConnectionType of 0 or less is left out of the block.
        If DBType > 0 Then vDBDetails = vDBDetails & "{DBTYPE=" & DBType & "}"

        ' This flag is added only when the system user has no password and NoPasswordAutoGet
        ' has not been set.
        If Parent.SystemUser.Password = "" And Not mblnNoPasswordAutoGet Then vDBDetails = vDBDetails & "{_privatePSWDAUTOGET=1}"

        vDBDetails = vDBDetails & _
                                 "{_privateDBSERVER=" + Parent.DatabaseConnectionDetails.Server + "}" & _
                                 "{_privateDBCATALOG=" + Parent.DatabaseConnectionDetails.Catalog + "}" & _
                                 "{_privateDBUSER=" + Parent.DatabaseConnectionDetails.UserName + "}" & _
                                 "{_privateDBPASSWORD=" + Parent.DatabaseConnectionDetails.PasswordToPassToCore + "}"

        If Parent.LanguageCode > "" Then
            vDBDetails = vDBDetails & "{_publicLANGCODE=" & Parent.LanguageCode & "}"
        End If

        If Parent.SessionVariables IsNot Nothing Then

            For Each Entry As SessionVariable In Parent.SessionVariables.Values

                ' Names are added as they are after the prefix. For example, name "X" with
                ' value "1" becomes "{_publicX=1}".
                If Entry.VisibleAsSystemVariable Then
                    ''If its visible as a system variable, only THEN do we prefix the variable with "_public" . Otherwise, for legacy reasons,
                    ''it means this is not a system variable and it will also be hidden from calling application
                    ''We therefore need the "_public" prefix if the item is a system variable. Otherwise we dont want it to be picked up as a system
                    ''variable, but hidden from the calling application as well and we launch it with the old "_private" prefix
                    vDBDetails = vDBDetails & "{_public" & Entry.Name & "=" & Entry.Value & "}"
                Else
                    vDBDetails = vDBDetails & "{_private" & Entry.Name & "=" & Entry.Value & "}"
                End If

            Next

        End If

        If Not Parent.SessionVariables Is Nothing AndAlso Parent.SessionVariables.ContainsKey("@VIP_DATA_PATH@") Then
            ' The -W value is appended directly to Command and is not part of the dash
            ' substitution, so any dashes in this path go through unchanged.
            Command = Command + " -W" + Parent.SessionVariables("@VIP_DATA_PATH@").Value
        End If


        '==============================================
        'vDBDetails must have "-" removed as this may effect direct command line parameter parsing in Evdavia.NET or any engine.
        '==============================================
        vDBDetails = Replace(vDBDetails, "-", CMD_LINE_DASH_SUBSTITUTION)

        ' The " -J" switch is prepended only after the dash substitution, so its own dash
        ' survives while every dash inside the block does not. For example,
        ' "{_privateDBSERVER=db-01}" is sent as " -J{_privateDBSERVER=db[__]01}".
        vDBDetails = " -J" + vDBDetails

        'add the session variable command line to the end
        Command = Command + vDBDetails

        ' An override exe is looked up in the same folder as the engine exe.
        If OverRideCoreEXE.Length > 0 Then
            ActualCoreEXE = GetEngineEXEPath + OverRideCoreEXE
        Else
            ActualCoreEXE = GetEngineEXEWithPath
        End If


        If Parent.DebugSettings.ShellDebugMode _
        Or ShowCommand Then
            ' InputBox returns "" on Cancel or when the text is cleared, and then nothing is
            ' launched and 0 is returned. Edits made in the box are not used: Command is
            ' launched as built.
            If InputBox(Command, ActualCoreEXE + " " + Command, Command, -1, -1) = "" Then
                DoNotLauchButDisplayToUser = True
            End If
        End If

        If Not DoNotLauchButDisplayToUser Then

            If System.IO.File.Exists(ActualCoreEXE) Then
                ' The stored command is the exe path, then the delimiter string, then the
                ' arguments. LaunchCommand and the encrypted request string read it back. It
                ' is set only when the exe exists, so a missing exe throws before anything is
                ' stored.
                mstrLastLaunchCommand = ActualCoreEXE + "<D3L!M!T3R>" + Command
                ' Returns 0 without starting a process. The command has still been built and
                ' stored.
                If DontLaunchJustGetCommand Then Exit Function

                Dim rvProcess As Process

                '=================================================
                ' RUN AS ELEVATED USER IF REQUIRED
                '=================================================
                If ElevateProcessToAdmin Then
                    '' WE elevate the process if we need to here and do NOT just start the process.
                    rvProcess = ShellProcessElevated(ActualCoreEXE, Command)
                Else
                    '' DIRECT launch of the new or changed process
                    rvProcess = Process.Start(ActualCoreEXE, Command)
                End If
                ' The process is Nothing when the UAC prompt was cancelled. In that case
                ' ProcessID stays 0 and 0 is returned.
                If Not rvProcess Is Nothing Then
                    ProcessID = rvProcess.Id


                    If WaitUntilComplete Then
                        ' This loop blocks the caller until the module exits, checking once a
                        ' second.
                        While rvProcess.HasExited = False
                            rvProcess.WaitForExit(1000)
                        End While
                    End If
                End If
                rvProcess = Nothing
            Else
                Throw New Exception(ActualCoreEXE & " cannot be found. Please make sure it is installed on this workstation.")
            End If

            Return ProcessID


        Else
            Return 0
        End If


    End Function

    Private marrRowMaskField As New ArrayList
    Private marrRowMaskCondition As New ArrayList

    Public Sub AddRowMask(ByVal FieldName As String, ByVal Condition As String)

        '===================================================================================
        ' Check at the point of passing the fields in that they are
        ' proper fully qualified fields
        '===================================================================================
        If FieldName.Contains(".") Then
            ' The field and condition lists are kept index-aligned, and RowMaskString reads
            ' them pair by pair.
            marrRowMaskField.Add(FieldName)
            marrRowMaskCondition.Add(Condition)
        Else
            Throw New Exception(String.Format("The FieldName {0} is not in in the Row Filter Condition : {1}", FieldName, Condition))
        End If
        '-----------------------------------------------------------------------------------
    End Sub

    Private ReadOnly Property RowMaskString() As String
        Get

            ' Returns "" when no masks were added, which keeps -9 off the command.
            If marrRowMaskField.Count > 0 Then
                Dim loc As Long
                Dim valField
                Dim valCondition

                RowMaskString = ""
                For loc = CLng(0) To marrRowMaskField.Count - 1
                    valField = marrRowMaskField.Item(CInt(loc))
                    valCondition = marrRowMaskCondition.Item(CInt(loc))
                    RowMaskString = RowMaskString + "{ROWMASK:" + valField.ToString + "}{" + valCondition.ToString + "}"
                Next
            Else
                RowMaskString = ""
            End If

        End Get
    End Property


    ''' <summary>
    ''' Ensures that evdavia.svd exists in the repository path. If not, then this routine uses the logic internal to Evdavia.NET to create it and populate it with the required information
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub EnsureMetaDataExists()
        If Not System.IO.File.Exists(Parent.Specifics.Repository.Path + "\evdavia.svd") Then
            ' This calls LaunchBICore directly, not ShellBIModule. ShellBIModule runs
            ' CreateRequiredIntegratedEntities, which calls back into EnsureMetaDataExists.
            ' The call waits until the engine exits so the file can be checked straight
            ' afterwards.
            Me.LaunchBICore("NOACTION", True, False)
            ' The file is checked again after the engine exits. If shell debug mode was
            ' cancelled and nothing ran, this throws.
            If Not System.IO.File.Exists(Parent.Specifics.Repository.Path + "\evdavia.svd") Then Throw New Exception("Metadata " + Parent.Specifics.Repository.Path + "\evdavia.svd" + " could not be created")
        End If
    End Sub


    ''' <summary>
    ''' Launches the data dictionary
    ''' </summary>
    ''' <remarks></remarks>
    Public Function LaunchDataDictionary() As Integer

        ' The link is opened with the shell's default handler. Nothing happens when it is
        ' empty, and 0 is returned either way.
        If Parent.Specifics.WhiteLabelling.DataDictionaryLink > "" Then
            Process.Start(Parent.Specifics.WhiteLabelling.DataDictionaryLink)
        End If

    End Function

    ''' <summary>
    ''' Launches the Security Manager Module of Evdavia.NET
    ''' </summary>
    ''' <remarks></remarks>
    Public Function LaunchSecurityManager(ByVal BypassSecurityAdmiPassword As Boolean) As Integer

        Return LaunchSecurityManager(BypassSecurityAdmiPassword, False, False)

    End Function

    ''' <summary>
    ''' Launches the Security Manager Module of Evdavia.NET
    ''' </summary>
    ''' <remarks></remarks>
    Public Function LaunchSecurityManager() As Integer

        Return LaunchSecurityManager(False, False, False)

    End Function

    ''' <summary>
    ''' Launches the Security Manager Module of Evdavia.NET
    ''' </summary>
    ''' <remarks></remarks>
    Public Function LaunchSecurityManager(ByVal BypassSecurityAdmiPassword As Boolean, ByVal AllowAddUsers As Boolean, ByVal AllowChangePasswords As Boolean, ByVal AppCode As String) As Integer
        ' AppCode is swapped in for this one call, and the -APP switch reads it. It is put
        ' back to "BICORE" when the inner call returns or throws.
        Me.AppCode = AppCode
        Try
            LaunchSecurityManager = LaunchSecurityManager(BypassSecurityAdmiPassword, AllowAddUsers, AllowChangePasswords)
        Finally
            Me.AppCode = "BICORE"
        End Try
    End Function

    ''' <summary>
    ''' Launches the Security Manager Module of Evdavia.NET
    ''' </summary>
    ''' <remarks></remarks>
    Public Function LaunchSecurityManager(ByVal BypassSecurityAdmiPassword As Boolean, ByVal AllowAddUsers As Boolean, ByVal AllowChangePasswords As Boolean) As Integer

        If Parent.Specifics.FeautrueSupport.SecurityManager Then

            '' When Evdavia licensing is used, pass the repository and integrated database
            '' connection strings on to the licensing component before the security manager is launched.

            Try
                ' Failures while handing the connection strings to the licensing component are
                ' swallowed so that the security manager can still launch.
                If Not Parent.Specifics.Licensing Is Nothing AndAlso Parent.Specifics.Licensing.UsesEvdaviaLicensing Then
                    Parent.Specifics.Licensing.RepositoryConnectionString = Me.RepositoryConnectionString
                    Parent.Specifics.Licensing.IntegratedDBConnectionString = Me.IntegratedDatabaseConnectionString
                End If
            Catch ex As Exception
                '' Try block just to handle any unset reference on specific components that may not be set
            End Try

            ' Users are synced only when the repository file already exists. This runs before
            ' the launch event and before EnsureMetaDataExists, so on a first run no sync
            ' happens.
            If System.IO.File.Exists(Parent.Specifics.Repository.Path + "\evdavia.svd") Then
                Dim SecurityUsers() As String = Parent.Specifics.Licensing.SystemUserList()
                If Not SecurityUsers Is Nothing Then Parent.SyncUsers(SecurityUsers, Nothing, "", Parent.TenantCode)
            End If

            If Parent.Specifics.AppEvents.BeforeSecurityManagerLaunch(False, Me._ConnectionString, Me.IntegratedDatabaseConnectionString) = ContinuationAction.Continue Then

                EnsureMetaDataExists()
                CreateRequiredIntegratedEntities()

                Dim Command As String

                ' Each switch is wrapped in quotes so that repository paths containing spaces
                ' stay a single argument.
                Command = """-REPOS=" & Parent.Specifics.Repository.Path & "\evdavia.svd" & """"
                Command = Command + " ""-APP=" + AppCode + """"

                '' Pass in the tenant code in case security manager needs to know this
                If Parent.TenantCode > "" Then
                    Command = Command + " ""-TENANTCODE=" & Parent.TenantCode & """"
                End If

                '' Pass in the language code in case AutoSyncUsers or other such a feature needs this
                If Parent.LanguageCode > "" Then
                    Command = Command + " ""-CULTURE=" & Parent.LanguageCode & """"
                End If

                ' Pass in the parameters
                If BypassSecurityAdmiPassword Then
                    Command = Command & " ""-BYPASSLOGON=1"""
                End If
                If AllowAddUsers Then
                    Command = Command & " ""-ADDUSERS=1"""
                End If
                If AllowChangePasswords Then
                    Command = Command & " ""-CHNGPSWD=1"""
                End If
                '-----------------------------------------------

                If mstrOverrideSecurityManagerTitle.Length > 0 Then Command = Command + " ""-TITLE=" + mstrOverrideSecurityManagerTitle + """"


                ' The security manager is a separate exe under the SM folder, with its own
                ' quoted switches instead of the engine syntax.
                Dim ActualCoreEXE As String = GetEngineEXEPath + "SM\EldaTra.exe"

                If System.IO.File.Exists(ActualCoreEXE) Then

                    Dim rvProcess As Process = Process.Start(ActualCoreEXE, Command)
                    Dim ProcessID As Integer = rvProcess.Id
                    rvProcess = Nothing
                    LaunchSecurityManager = ProcessID

                Else
                    Throw New Exception(ActualCoreEXE & " cannot be found. Please make sure it is installed.")
                End If

            End If

        Else
            Throw New Exception("Security Manager is not supported by " + Parent.Specifics.WhiteLabelling.ProductName)
        End If

    End Function

    ''' <summary>
    ''' Launches the Security Manager Module of Evdavia.NET
    ''' </summary>
    ''' <remarks></remarks>
    Public Function LaunchSecurityManager(ByVal BypassSecurityAdmiPassword As Boolean, ByVal AllowAddUsers As Boolean) As Integer

        Return LaunchSecurityManager(BypassSecurityAdmiPassword, AllowAddUsers, False)

    End Function

    ''' <summary>
    ''' Launches the Tenant Viewer Module of Evdavia.NET
    ''' </summary>
    ''' <remarks></remarks>
    Public Function LaunchTenantViewer() As Integer

        If Parent.Specifics.FeautrueSupport.Tenanting Then

            ' The tenant viewer receives only the repository file path, unquoted.
            Dim Command As String = Parent.Specifics.Repository.Path & "\evdavia.svd"

            Dim ActualCoreEXE As String = GetEngineEXEPath + "\TV\ALTenantViewer.exe"

            If System.IO.File.Exists(ActualCoreEXE) Then

                Dim rvProcess As Process = Process.Start(ActualCoreEXE, Command)
                Dim ProcessID As Integer = rvProcess.Id
                rvProcess = Nothing
                LaunchTenantViewer = ProcessID

            Else
                Throw New Exception(ActualCoreEXE & " cannot be found. Please make sure it is installed.")
            End If

        Else
            Throw New Exception("Tenanting is not supported by " + Parent.Specifics.WhiteLabelling.ProductName)
        End If

    End Function

    ''' <summary>
    ''' Returns the connection String of the Node Repository (ACCESS Database)
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function _ConnectionString() As String

        Dim pstrConnect As String = "Provider=Microsoft.Jet.OLEDB.4.0;" _
                                    + "Data Source=" + Parent.Specifics.Repository.Path + "\evdavia.svd;" _
                                    + "Jet OLEDB:Database Password=@@SVD_PASSWORD@@;"

        ' The password placeholder is filled in after the string is built.
        pstrConnect = pstrConnect.Replace("@@SVD_PASSWORD@@", "<svd-password>")

        _ConnectionString = pstrConnect


    End Function

    ''' <summary>
    ''' Property which returns the connection string to the repository. This allows you to incorporate the Metabase into other applications easily without social collision.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property RepositoryConnectionString() As String
        Get
            Return _ConnectionString()
        End Get
    End Property


    Friend Sub DumpResources(ByVal LangCode As String)
        ' The language code is appended directly to the module code, for example "DUMPRESen".
        ShellBIModule("DUMPRES" & LangCode, False, False)
    End Sub

    ''' <summary>
    ''' Resets the trial mechanisim
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub ResetTrial()
        ' Runs without launch assertions, so no system user is needed.
        ShellBIModule("KILLTIMEBOMB", False, False)
    End Sub

    ''' <summary>
    ''' runs a report reqeust launched from a hierarchal scheduler
    ''' </summary>
    ''' <remarks></remarks>
    Public Function LaunchReportRequest(ByVal RequestID As Int64) As Integer

        ' The licence is checked before the request assertions touch the repository.
        If Not Me.Parent.Specifics.Licensing.RequestServerLicensed Then Throw New Exception("Request Server is not licensed")

        Assertions.RequestAssertions(_ConnectionString(), RequestID)

        ' No ShowCommand is passed, so the command is shown only in shell debug mode.
        Return ShellBIModule("-RQ" & RequestID.ToString, False, True)

    End Function

    ''' <summary>
    ''' runs a report reqeust in an unattended mode
    ''' </summary>
    ''' <remarks></remarks>
    Public Function LaunchReportRequestUnattended(ByVal RequestID As Int64) As Integer

        If Not Me.Parent.Specifics.Licensing.RequestServerLicensed Then Throw New Exception("Request Server is not licensed")

        Assertions.RequestAssertions(_ConnectionString(), RequestID)

        ' Unlike LaunchReportRequest, this passes no ShowCommand, so no input box is shown.
        Return ShellBIModule("-RQU" & RequestID.ToString, False, True)

    End Function

    Private Const COMMAND_ENCRYPT_KEY As String = "<command-encrypt-key>"

    ''' <summary>
    ''' Encrypts a complete launch string used to shell the module for scheduler use.
    ''' Objects requiring launching of this module MUST USE this method to obtain the complete string
    ''' The engine will use the common DECRYPTSTRING function to decipher this string for reliable ALL platform coverage
    ''' </summary>
    ''' <remarks></remarks>
    Public Function GetCommandEncrypted_LaunchReportRequestUnattended(ByVal RequestID As Int64) As String

        Assertions.RequestAssertions(_ConnectionString(), RequestID)

        ' DontLaunchJustGetCommand is True, so the command is only built and stored, never
        ' started. The engine exe must still exist, or this throws.
        ShellBIModule("-RQU" & RequestID.ToString, False, True, False, True)

        Dim clsBF As New clsBlowfish

        ' What gets encrypted is the full stored string: exe path, delimiter and arguments.
        Return clsBF.EncryptString(mstrLastLaunchCommand, COMMAND_ENCRYPT_KEY, False, 10)

    End Function

    ''' <summary>
    ''' Creates the integrated database tables required by the bridge component when they do not exist yet
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub CreateRequiredIntegratedEntities()

        Dim TableName As String = ""

        Try
            If Not Parent.Specifics.FeautrueSupport.RequireIntegratedEntities Is Nothing Then
                With Parent.Specifics.FeautrueSupport.RequireIntegratedEntities
                    If .Required Then
                        ' IntegratedDatabaseConnectionString returns "" while the repository
                        ' file is missing, so the file must exist before the connection string
                        ' is read.
                        EnsureMetaDataExists()

                        Dim ConnectionString As String = IntegratedDatabaseConnectionString
                        Dim EntityDefinitions As Dictionary(Of String, IEntitySpecifier) = .EntityDefinitions

                        If Not EntityDefinitions Is Nothing Then
                            For Each Entity As IEntitySpecifier In EntityDefinitions.Values
                                TableName = Entity.Name
                                If Not DoesIntegratedDBTableExist(TableName, ConnectionString) Then
                                    ExecuteScriptAgainstIntegratedDB(Entity.CreationScript, ConnectionString)
                                End If
                            Next
                        End If
                    End If
                End With
            End If
        Catch ex As Exception
            ' TableName holds the table being checked or created when the error happened, and
            ' is still "" if the failure came before the loop. Regex.Unescape turns escape
            ' sequences in the resource text into real characters.
            Throw New Exception(String.Format(Regex.Unescape(My.Resources.ExceptionCreatingDBEntities), TableName, ex.Message))
        End Try

    End Sub

    ''' <summary>
    ''' Property which returns the specific connection string that the Integrator obects integrated database connection details maps to. This allows third party developers to use there existig connection object
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property IntegratedDatabaseConnectionString() As String
        Get
            Dim strConnect As String = ""

            ' Returns "" when the repository file does not exist, or when no format was found.
            If System.IO.File.Exists(Parent.Specifics.Repository.Path + "\evdavia.svd") Then

                Dim dao As ALDATA.CData = New ALDATA.CData(Me._ConnectionString)
                ' The connection string format is looked up in the repository by the numeric
                ' ConnectionType. Its placeholders are then filled in, so
                ' "Server=%SERVER%;Database=%CAT%" with server "S1" and catalog "C1" becomes
                ' "Server=S1;Database=C1".
                strConnect = CStr(dao.ExecuteScalar("SELECT format FROM connection_type WHERE id = " + CInt(Parent.DatabaseConnectionDetails.ConnectionType).ToString()))
                dao.DisConnect()
                dao = Nothing

                If strConnect > "" Then
                    strConnect = strConnect.Replace("%SERVER%", Parent.DatabaseConnectionDetails.Server)
                    strConnect = strConnect.Replace("%CAT%", Parent.DatabaseConnectionDetails.Catalog)
                    strConnect = strConnect.Replace("%UID%", Parent.DatabaseConnectionDetails.UserName)
                    strConnect = strConnect.Replace("%PWD%", Parent.DatabaseConnectionDetails.Password)
                End If

            End If

            Return strConnect

        End Get
    End Property

    ''' <summary>
    ''' This propery attempts to connect to the integrated database based on the property values contained within the DatabaseConnectionDetails object. 
    ''' Returns TRUE if connection succesful, FALSE if it is not. Also populates the ConnectErrorMessage ByRef paramter with the exception message.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function TestIntegratedDatabaseConnect(ByRef ConnectErrorMessage As String) As Boolean

        ' This is outside the Try, so a failure to create the metadata propagates instead of
        ' returning False.
        EnsureMetaDataExists()

        Try
            ' Inside the Try, so an unset DatabaseConnectionDetails comes back as False with
            ' this message.
            If Parent.DatabaseConnectionDetails Is Nothing Then Throw New Exception("Integrator.DatabaseConnectionDetails not set")

            Dim dao As ALDATA.CData

            dao = New ALDATA.CData(IntegratedDatabaseConnectionString)

            ' The connection is opened only to prove the details work, then closed straight
            ' away.
            With dao.Connection
                .Open()
                If .State <> ConnectionState.Closed Then .Close()
            End With
            dao = Nothing

            Return True
        Catch ex As Exception
            ConnectErrorMessage = ex.Message
            Return False
        End Try

    End Function


    ''' <summary>
    ''' This function will raise the Before-Security Manager Launch Event so third parties are able to validate connect details
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ValidateConnectDetails(ByVal Server As String, ByVal Catalog As String, ByVal User As String, ByVal Password As String) As ContinuationAction
        EnsureMetaDataExists()
        ValidateConnectDetails = Parent.Specifics.AppEvents.ValidateConnectDetails(Server, Catalog, User, Password)
    End Function

    Private Function DoesIntegratedDBTableExist(ByVal TableName As String, ByVal ConnectionString As String) As Boolean

        Dim dao = New ALDATA.CData(ConnectionString)
        DoesIntegratedDBTableExist = dao.TableExists(TableName)
        dao.DisConnect()
        ' Disconnects straight after the check, so each table check opens its own connection.
        dao = Nothing

    End Function

    Friend ReadOnly Property IsSecurityOn As Boolean
        Get
            Dim SecurityFlag_variant As Object = Nothing

            Dim dao As ALDATA.CData = New ALDATA.CData(_ConnectionString)
            ' MAX(ABS()) makes security count as on when any row has a non-zero security_on,
            ' whether positive or negative.
            SecurityFlag_variant = dao.ExecuteScalar("SELECT MAX(ABS(security_on)) FROM master;")

            If SecurityFlag_variant Is Nothing Then
                IsSecurityOn = False
            Else
                IsSecurityOn = SecurityFlag_variant > 0
            End If

            dao.DisConnect()
            dao = Nothing

        End Get
    End Property

    Private Function ExecuteScriptAgainstIntegratedDB(ByVal SQL As String, ByVal ConnectionString As String) As Boolean

        Dim dao = New ALDATA.CData(ConnectionString)
        dao.ExecTransaction(SQL)
        dao.DisConnect()
        dao = Nothing

    End Function

    ''' <summary>
    ''' Launches the passed EXE in a MODERN UX aware way and returns the idea of the process so the calling app can use the EXE as it sees fit
    ''' </summary>
    ''' <param name="strEXEPath">Path to the EXE</param>
    ''' <param name="strCmd">The command to run</param>
    ''' <returns>Returns a handle on the process if it was started, otherwise nothing</returns>
    ''' <remarks></remarks>
    Public Function ShellProcessElevated(ByVal strEXEPath As String, ByVal strCmd As String) As Process

        '' Start the child process in elevated mode
        '' Run the elevation helper EXE with the required permissions to be run with ELEVATED permission
        '' Then pass in the path to the EXE we want to start as a parameter along with any start up parameters that are required
        Dim sPlelevateEXEPath As String = GetPLELEVATEEXEWithPath

        ' The target exe path is quoted so a path with spaces stays one argument to the
        ' helper. The arguments are appended as they are.
        Dim pi As ProcessStartInfo = New ProcessStartInfo(sPlelevateEXEPath, """" & strEXEPath & """" & " " & strCmd)

        '' Execute the process.
        Try
            Return Diagnostics.Process.Start(pi)
        Catch ex As Win32Exception

            '' This exception handler is needed in case the user clicks "Cancel" on the UAC screen
            '' Otherwise you get an unhandled exception
            '' So if the real error is not 1223 then rethrow it, otherwise return nothing.

            If ex.NativeErrorCode <> 1223 Then
                Throw (ex)
            Else
                Return Nothing
            End If

        Catch ex As Exception
            Throw ex
        End Try

    End Function

#End Region

#Region " Properties "

    Private mblnNoPasswordAutoGet As Boolean = False
    ''' <summary>
    ''' Write-only. It is read only while building the -J block.
    ''' </summary>
    Public WriteOnly Property NoPasswordAutoGet() As Boolean
        Set(ByVal value As Boolean)
            mblnNoPasswordAutoGet = value
        End Set
    End Property

    Private mstrOverrideSecurityManagerTitle As String = ""
    Public Property OverrideSecurityManagerTitle() As String
        Get
            Return mstrOverrideSecurityManagerTitle
        End Get
        Set(ByVal Value As String)
            mstrOverrideSecurityManagerTitle = Value
        End Set
    End Property

#End Region

#Region " IsIn "

    ''' <summary>
    ''' Returns False for anything that is not an array.
    ''' </summary>
    Private Function IsIn(ByRef ArrayObject As Object, ByRef ElementObject As Object) As Boolean

        If Not IsArray(ArrayObject) Then Return False
        ' Array.IndexOf returns the lower bound minus one when nothing matches, which is -1
        ' for these zero-based arrays. Matching uses Equals, so the level letters are
        ' case-sensitive: "v" is rejected.
        If Array.IndexOf(ArrayObject, ElementObject) = LBound(ArrayObject) - 1 Then Return False

        Return True

    End Function

#End Region

#Region " ILauncher "

    Public Function LaunchCommand(ByVal Modulecode As String) As String
        ' Builds the command without launching. Nothing is asserted, but the required
        ' integrated tables are still created first.
        ShellBIModule(Modulecode, False, False, False, True)
        Return mstrLastLaunchCommand
    End Function

    Public Function LaunchModule(ByVal ModuleCode As String, ByVal WaitUntilComplete As Boolean _
                                  , ByVal EnforceLaunchAssertions As Boolean, Optional ByVal ElevateProcessToAdmin As Boolean = False, Optional ByVal OverrideCoreEXE As String = "") As Long Implements ILauncher.LaunchModule
        ' This is the interface entry point. It never shows the command and always launches.
        Return ShellBIModule(ModuleCode, WaitUntilComplete, EnforceLaunchAssertions, False, False, ElevateProcessToAdmin, OverrideCoreEXE)
    End Function

#End Region

End Class
