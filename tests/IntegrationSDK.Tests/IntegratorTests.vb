Imports System.IO
Imports ALDATA
Imports Evdavia.NET.Integration.Interfaces
Imports Evdavia.NET.Integration.SDK
Imports Microsoft.Win32
Imports Xunit

' One class: the tests share the licensor's fields and the engine stand-in's log, so they run one by one.
Public Class IntegratorTests
    ''' <summary>
    ''' xUnit makes a new instance for each test, so every test gets its own repository folder and
    ''' log path.
    ''' </summary>
    Private ReadOnly mstrRepos As String = Path.Combine(Path.GetTempPath(), "sdk_" & Guid.NewGuid().ToString("N"))
    Private ReadOnly mstrLog As String = Path.Combine(mstrRepos, "engine.log")
    Private Shared ReadOnly BinPath As String = Path.GetDirectoryName(GetType(IntegratorTests).Assembly.Location)

    Public Sub New()
        Directory.CreateDirectory(mstrRepos)
        ' Tests below change TestLicensor's shared fields (Flags, Answer, Key, Entities and
        ' others). Reset runs with the new folder before each test.
        TestLicensor.Reset(mstrRepos)
        ' The BICore.exe that launches run writes each call it receives to the file named in
        ' STUB_LOG, one tab-separated line per call.
        Environment.SetEnvironmentVariable("STUB_LOG", mstrLog)
    End Sub

    ' evdavia.svd in the repository folder, made from the metabase script.
    Private Function NewMetabase() As CData
        ' The empty file becomes the Jet data source. Metabase.sql from the test's bin folder then
        ' creates the repository tables the tests query, such as sec_user, tenant, company,
        ' master, report, request and connection_type.
        File.WriteAllBytes(Path.Combine(mstrRepos, "evdavia.svd"), New Byte() {})
        Dim data As New CData("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & Path.Combine(mstrRepos, "evdavia.svd") & ";")
        data.ExecTransaction(File.ReadAllText(Path.Combine(BinPath, "Metabase.sql")))
        Return data
    End Function

    Private Shared Function NewIntegrator() As Integrator
        Dim it As New Integrator()
        ' Loads the licensor straight from this assembly's path and type name, without reading any
        ' LOAD.INI.
        it.LoadLicenseIntegrationLibrary(GetType(TestLicensor).Assembly.Location, GetType(TestLicensor).FullName)
        Return it
    End Function

    ' The engine stand-in's calls (it logs asynchronously when not waited for).
    Private Function EngineCalls(Optional ByVal Count As Integer = 1) As String()
        ' Polls up to 100 times at 100 ms, about ten seconds, until the log holds Count lines. On
        ' timeout it returns an empty array, so a caller's (0) index fails the test.
        For i = 1 To 100
            If File.Exists(mstrLog) AndAlso File.ReadAllLines(mstrLog).Length >= Count Then Return File.ReadAllLines(mstrLog)
            Threading.Thread.Sleep(100)
        Next
        Return New String() {}
    End Function

    <Fact>
    Public Sub LicensorComesFromLoadIniAndNothingIsLicensedWithoutIt()
        Dim it As New Integrator()
        ' Until a licensor is loaded, licence queries throw NullReferenceException, while
        ' MetaDataExists still answers False.
        Assert.Throws(Of NullReferenceException)(Function() it.ReportManagerLicenses())
        Assert.Throws(Of NullReferenceException)(Function() it.TrialMechanismDays())
        Assert.False(it.MetaDataExists)

        ' Loading from a folder fails first on a missing LOAD.INI, then on a LOAD.INI that has
        ' LoaderClass but no Loader.
        Dim ex = Assert.Throws(Of Exception)(Sub() it.LoadLicenseIntegrationLibrary(mstrRepos))
        Assert.Contains("LOAD.INI is missing", ex.Message)
        File.WriteAllText(Path.Combine(mstrRepos, "LOAD.INI"), "[Main]" & vbCrLf & "LoaderClass=X" & vbCrLf)
        ex = Assert.Throws(Of Exception)(Sub() it.LoadLicenseIntegrationLibrary(mstrRepos))
        Assert.Contains("The Loader setting", ex.Message)

        ' With no argument the loader reads LOAD.INI in the bin folder, which also becomes
        ' CorePath. The file is deleted in Finally so no later test picks it up.
        Dim ini = Path.Combine(BinPath, "LOAD.INI")
        File.WriteAllText(ini, "[Main]" & vbCrLf & "Loader=IntegrationSDK.Tests.dll" & vbCrLf & "LoaderClass=IntegrationSDK.Tests.TestLicensor" & vbCrLf)
        Try
            it.LoadLicenseIntegrationLibrary()
        Finally
            File.Delete(ini)
        End Try
        Assert.Equal(BinPath, it.CorePath)
        Assert.IsType(Of TestLicensor)(it.Specifics)
        ' With no flags set, TestLicensor licenses nothing, so every count sums to 0 and every
        ' Boolean licence is False.
        Assert.Equal(0, it.ReportManagerLicenses() + it.GeneratorLicenses() + it.ViewerLicenses() + it.TrialMechanismDays())
        Assert.False(it.OLAPLicense() OrElse it.ETLLicensed() OrElse it.AdminToolLicense())
    End Sub

    <Fact>
    Public Sub UnlicensedModulesAndRequestsAreRefused()
        TestLicensor.Flags.Add("OLAP")
        Dim data = NewMetabase()
        Dim it = NewIntegrator()
        it.SystemUser.User = "ann"
        ' The messages separate a module the licensor flags but does not license (OLAP) from one
        ' it does not support at all (ETL).
        Assert.Equal("OLAP Manager not licensed", Assert.Throws(Of Exception)(Function() it.Launcher.LaunchOLAPManager()).Message)
        Assert.Equal("ETL Manager is not supported by SDK Test", Assert.Throws(Of Exception)(Function() it.Launcher.LaunchETLManager()).Message)
        Assert.Equal("Request Server is not licensed", Assert.Throws(Of Exception)(Function() it.Launcher.LaunchReportRequest(1)).Message)
        ' With the product's own licensing the admin tool needs a company with licences in the repository.
        TestLicensor.Flags.Add("EvdaviaLicensing")
        Assert.False(it.AdminToolLicense())
        data.ExecTransaction("INSERT INTO company (name, std_licenses) VALUES ('ACME', 0)")
        ' A company row with 0 standard licences still gives no admin tool licence.
        Assert.False(it.AdminToolLicense())
        ' Every refusal above comes before the engine is run, so no log exists.
        Assert.False(File.Exists(mstrLog))
    End Sub

    <Fact>
    Public Sub TrialDaysAreReadFromTheUsersRegistryAndResetByTheEngine()
        NewMetabase()
        Dim it = NewIntegrator()
        Dim keyName = "SOFTWARE\SDKTestPartner\SDK Test\Version 1"
        Registry.CurrentUser.DeleteSubKeyTree("SOFTWARE\SDKTestPartner", False)
        ' With no registry key the remaining trial days read as -1. The key is deleted before and
        ' after so the user's registry is left as found.
        Assert.Equal(-1L, it.TrialDaysRemaining())
        Using key = Registry.CurrentUser.CreateSubKey(keyName)
            key.SetValue("TrialDays", "0")
        End Using
        Try
            Assert.Equal(0L, it.TrialDaysRemaining())
        Finally
            Registry.CurrentUser.DeleteSubKeyTree("SOFTWARE\SDKTestPartner", False)
        End Try

        it.Launcher.ResetTrial()
        ' ResetTrial sends KILLTIMEBOMB. The -J block carries session values in braces: empty
        ' database details, the password auto-get flag and the default language code "en".
        Assert.Equal("BICore.exe" & vbTab & "KILLTIMEBOMB" & vbTab & "-J{_privatePSWDAUTOGET=1}{_privateDBSERVER=}{_privateDBCATALOG=}{_privateDBUSER=}{_privateDBPASSWORD=}{_publicLANGCODE=en}", EngineCalls()(0))
    End Sub

    <Fact>
    Public Sub SyncUsersAddsOnlyMissingUsersInTheirRoles()
        Dim data = NewMetabase()
        Dim it = NewIntegrator()
        ' The first call adds ann as an administrator and bob as a user, both with "pw" in tenant
        ' T1.
        Assert.True(it.SyncUsers({"ann", "bob"}, {"ann"}, "pw", "T1"))
        ' ann already exists and is skipped, but "Bob" is added as a user beside "bob", so names
        ' are matched with case.
        Assert.True(it.SyncUsers({"ann", "Bob", "cy"}, {"cy"}, "", "T1"))
        ' With no tenant, ann is added again as a user with no tenant row, so a user is matched
        ' within a tenant.
        Assert.True(it.SyncUsers({"ann"}, Nothing))
        Dim rows = data.GetDataArrayList("SELECT u.name, u.role_name, u.password, t.code FROM sec_user u LEFT JOIN tenant t ON t.id = u.tenant_id ORDER BY u.id")
        Assert.Equal({"ann", "Administrators", "pw", "T1"}, rows(0))
        Assert.Equal({"bob", "Users", "pw", "T1"}, rows(1))
        Assert.Equal({"Bob", "Users", "", "T1"}, rows(2))
        Assert.Equal({"cy", "Administrators", "", "T1"}, rows(3))
        Assert.Equal(New Object() {"ann", "Users", "", DBNull.Value}, rows(4))
        Assert.Equal(5, rows.Count)
        ' T1 is stored only once although two calls named it.
        Assert.Equal(1, data.ExecuteScalar("SELECT COUNT(*) FROM tenant"))
    End Sub

    <Fact>
    Public Sub MissingRepositoryIsMadeByTheEngineOrRefused()
        Dim it = NewIntegrator()
        ' With no evdavia.svd, SyncUsers runs the engine with NOACTION to make it. The file is
        ' still missing afterwards, so the call throws with the full path.
        Dim ex = Assert.Throws(Of Exception)(Function() it.SyncUsers({"ann"}, Nothing))
        Assert.Equal("Metadata " & mstrRepos & "\evdavia.svd could not be created", ex.Message)
        Assert.StartsWith("BICore.exe" & vbTab & "NOACTION", EngineCalls()(0))
    End Sub

    <Fact>
    Public Sub ModuleIsLaunchedOnTheEngineWithTheSessionOnItsCommandLine()
        TestLicensor.Flags.Add("Tenanting")
        NewMetabase()
        Dim it = NewIntegrator()
        it.SystemUser.User = "ann"
        it.SystemUser.Password = "secret"
        it.TenantCode = "T-1"
        it.DatabaseConnectionDetails.Server = "db-01"
        it.DatabaseConnectionDetails.Catalog = "Sales"
        it.AddSessionVariable("PERIOD", "2024-01", True)
        ' The second PERIOD replaces the first, so only 2024-02 reaches the command line.
        it.AddSessionVariable("PERIOD", "2024-02", True)
        ' A name added as not public gets the _private prefix in -J and also becomes the -W
        ' argument.
        it.AddSessionVariable("@VIP_DATA_PATH@", "/data/vip", False)
        Assert.True(it.Launcher.LaunchModule("RMNG", True, True) > 0)
        Dim args = EngineCalls()(0).Split(vbTab(0))
        Assert.Equal({"BICore.exe", "RMNG", "-Iann"}, args.Take(3))
        Assert.StartsWith("-E", args(3))
        ' The -E argument must not carry the password text in the clear.
        Assert.DoesNotContain("secret", args(3))
        Assert.Equal("-W/data/vip", args(4))
        ' Hyphens in values become [__]: T-1 gives T[__]1 and db-01 gives db[__]01. TENANT_CODE
        ' appears because the Tenanting flag is set.
        Assert.Equal("-J{TENANT_CODE=T[__]1}{_privateDBSERVER=db[__]01}{_privateDBCATALOG=Sales}{_privateDBUSER=}{_privateDBPASSWORD=}{_publicLANGCODE=en}{_publicPERIOD=2024[__]02}{_private@VIP_DATA_PATH@=/data/vip}", args(5))
    End Sub

    <Fact>
    Public Sub LaunchAssertionsCheckUserLevelsAndRowMasks()
        NewMetabase()
        Dim it = NewIntegrator()
        ' Without SystemUser.User set, the launch is refused before anything runs.
        Assert.Contains("SystemUser.User] must be set", Assert.Throws(Of Exception)(Function() it.Launcher.LaunchModule("RMNG", False, True)).Message)
        ' A user level set while the licensor has no user levels stops even an unasserted launch.
        it.UserLevel = 3
        Assert.Contains("User Level Security is not to be supported", Assert.Throws(Of Exception)(Function() it.Launcher.LaunchCommand("RMNG")).Message)

        TestLicensor.Flags.UnionWith({"UserLevels", "MaintenanceLevels"})
        it.SystemUser.User = "ann"
        it.UserLevel = 9
        ' Once the licensor supports user levels, a level outside 1 to 5, here 9, is refused.
        Assert.Contains("either 1, 2, 3, 4 or 5", Assert.Throws(Of Exception)(Function() it.Launcher.LaunchModule("RMNG", False, True)).Message)
        it.UserLevel = 2
        it.ReportMaintenanceLevel = "v"
        ' The maintenance level is matched with case, so a lowercase "v" is refused.
        Assert.Contains("either V, F or N", Assert.Throws(Of Exception)(Function() it.Launcher.LaunchModule("RMNG", False, True)).Message)
        it.ReportMaintenanceLevel = "F"
        ' A row mask column must be written as table.column; "Region" alone throws.
        Assert.Throws(Of Exception)(Sub() it.Launcher.AddRowMask("Region", "='N'"))
        it.Launcher.AddRowMask("Sales.Region", "='N'")
        it.Launcher.NoPasswordAutoGet = True
        ' LaunchCommand only builds the command. The level goes in as -72, the maintenance level
        ' as -8F and the row mask as -9{column}{condition}. NoPasswordAutoGet drops the
        ' _privatePSWDAUTOGET=1 entry seen in the ResetTrial call.
        Assert.Equal(Path.Combine(BinPath, "") & "\BICore.exe<D3L!M!T3R> RMNG -Iann -72 -8F -9{ROWMASK:Sales.Region}{='N'} -J{_privateDBSERVER=}{_privateDBCATALOG=}{_privateDBUSER=}{_privateDBPASSWORD=}{_publicLANGCODE=en}",
                     it.Launcher.LaunchCommand("RMNG"))
        ' Building the command does not run the engine, so no log is written.
        Assert.False(File.Exists(mstrLog))
    End Sub

    <Fact>
    Public Sub ViewerIsMadeByNameAndRunsThePickedReportOnTheEngine()
        NewMetabase()
        Dim it = NewIntegrator()
        it.SystemUser.User = "ann"
        it.Launcher.AddRowMask("Sales.Units", ">5")
        it.Launcher.LaunchViewer()
        ' The report picked in the viewer reaches the engine as -R42, followed by the user and the
        ' row mask in the same -9 form used by LaunchCommand.
        Assert.StartsWith("BICore.exe" & vbTab & "-R42" & vbTab & "-Iann" & vbTab & "-9{ROWMASK:Sales.Units}{>5}" & vbTab & "-J", EngineCalls()(0))
    End Sub

    <Fact>
    Public Sub LicenceManagerRunsOnTheEngineWithoutAUser()
        NewMetabase()
        Dim it = NewIntegrator()
        ' The licence manager launches with no SystemUser.User set and returns a positive value.
        Assert.True(it.Launcher.LaunchLicenseManager() > 0)
        Assert.StartsWith("BICore.exe" & vbTab & "LICMAN" & vbTab & "-J", EngineCalls()(0))
    End Sub

    <Fact>
    Public Sub LicensorCanStopALaunch()
        NewMetabase()
        TestLicensor.Answer = ContinuationAction.Cancel
        Dim it = NewIntegrator()
        it.SystemUser.User = "ann"
        Assert.Equal(0, it.Launcher.LaunchReportManager())
        Assert.Equal(0, it.Launcher.LaunchViewer())
        Assert.Equal(ContinuationAction.Cancel, it.Launcher.ValidateConnectDetails("s", "c", "u", "p"))
        ' When the licensor answers Cancel, both launches return 0, validation passes Cancel back,
        ' and the engine is never run.
        Assert.False(File.Exists(mstrLog))
    End Sub

    <Fact>
    Public Sub IntegratedTablesAreMadeInTheDatabaseTheConnectionTypeNames()
        Dim data = NewMetabase()
        data.ExecTransaction("INSERT INTO connection_type (id, format) VALUES (7, 'Provider=Microsoft.Jet.OLEDB.4.0;Data Source=%SERVER%/%CAT%;User=%UID%;')")
        File.WriteAllBytes(Path.Combine(mstrRepos, "int.db"), New Byte() {})
        TestLicensor.DbType = 7
        TestLicensor.Entities.Add("bi_link", New TestEntity("bi_link", "CREATE TABLE bi_link (id INTEGER)"))
        Dim it = NewIntegrator()
        it.DatabaseConnectionDetails.Server = mstrRepos
        it.DatabaseConnectionDetails.Catalog = "int.db"
        Dim conn = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & mstrRepos & "/int.db;User=;"
        Assert.Equal(conn, it.Launcher.IntegratedDatabaseConnectionString)
        ' Launching first creates each licensor entity's table in the integrated database; bi_link
        ' exists afterwards.
        it.Launcher.LaunchCommand("RMNG")
        Assert.True(New CData(conn).TableExists("bi_link"))
        Dim message As String = Nothing
        Assert.True(it.Launcher.TestIntegratedDatabaseConnect(message))

        TestLicensor.Entities.Add("bad", New TestEntity("bad", "CREATE TABLEX bad"))
        ' An entity whose DDL fails stops the launch with a message naming its table.
        Dim ex = Assert.Throws(Of Exception)(Function() it.Launcher.LaunchCommand("RMNG"))
        Assert.StartsWith("The table bad could not be created in the integrated database." & vbCrLf, ex.Message)
    End Sub

    <Fact>
    Public Sub SchedulerGetsTheRequestCommandEncryptedOnlyForAnExistingRequest()
        Dim data = NewMetabase()
        Dim it = NewIntegrator()
        it.SystemUser.User = "ann"
        ' Asking for the command of a request that has no row throws before anything is encrypted.
        Assert.Contains("Request 5 does not exist", Assert.Throws(Of Exception)(Function() it.Launcher.GetCommandEncrypted_LaunchReportRequestUnattended(5)).Message)
        data.ExecTransaction("INSERT INTO report (id, name) VALUES (3, 'Sales'); INSERT INTO request (ID, name, ReportID) VALUES (5, 'Sales_1', 3)")
        Dim encrypted = it.Launcher.GetCommandEncrypted_LaunchReportRequestUnattended(5)
        Assert.False(String.IsNullOrEmpty(encrypted))
        ' The result is not empty and does not contain the request flag -RQU5 in plain text.
        Assert.DoesNotContain("-RQU5", encrypted)
        Assert.False(File.Exists(mstrLog))
    End Sub

    <Fact>
    Public Sub ValidateNeedsKeyRepositoryAndConnectionType()
        Dim it = NewIntegrator()
        ' Validate checks in order: the integration key, then the CAB metadata file, then the
        ' repository path. Validate2 fails with its own message.
        Assert.StartsWith("No integration key", Assert.Throws(Of Exception)(Sub() it.Validate()).Message)
        TestLicensor.Key = "KEY"
        Assert.StartsWith("No CAB Metadata file", Assert.Throws(Of Exception)(Sub() it.Validate()).Message)
        TestLicensor.RepositoryPath = ""
        Assert.StartsWith("No repository path", Assert.Throws(Of Exception)(Sub() it.Validate()).Message)
        Assert.StartsWith("Please set the properties", Assert.Throws(Of Exception)(Sub() it.Validate2()).Message)
    End Sub

    <Fact>
    Public Sub ResourceOverridersBecomeKeyAndTextPairs()
        Dim it = NewIntegrator()
        ' With no overriders the result is a 2-by-1 array of empty strings. Two overriders give
        ' keys in row 0 and texts in row 1, and an empty collection gives a 1-by-1 array holding
        ' Nothing.
        Assert.Equal(New String(,) {{""}, {""}}, it.LabelResourceOverriders)
        TestLicensor.Overriders = New ResourceOverrideCollection From {
            New ResourceOverrider With {.ResourceKey = "K1", .ResourceString = "One"},
            New ResourceOverrider With {.ResourceKey = "K2", .ResourceString = "Two"}}
        Assert.Equal(New String(,) {{"K1", "K2"}, {"One", "Two"}}, it.PromptResourceOverriders)
        TestLicensor.Overriders = New ResourceOverrideCollection()
        Assert.Equal(New String(,) {{Nothing}}, it.ErrorMessagesResourceOverriders)
    End Sub

    <Fact>
    Public Sub SecurityManagerLaunchSyncsTheLicensorsUsersFirst()
        Dim data = NewMetabase()
        TestLicensor.Users = {"dan"}
        Dim it = NewIntegrator()
        Assert.Equal("Security Manager is not supported by SDK Test", Assert.Throws(Of Exception)(Function() it.Launcher.LaunchSecurityManager()).Message)
        TestLicensor.Flags.Add("SecurityManager")
        ' The licensor's users are synced into sec_user ("dan") before the launch fails on the
        ' missing SM\EldaTra.exe.
        Assert.EndsWith("SM\EldaTra.exe cannot be found. Please make sure it is installed.", Assert.Throws(Of Exception)(Function() it.Launcher.LaunchSecurityManager()).Message)
        Assert.Equal("dan", data.ExecuteScalar("SELECT name FROM sec_user"))

        data.ExecTransaction("INSERT INTO master (security_on) VALUES (0)")
        Assert.False(it.IsSecurityOn)
        data.ExecTransaction("UPDATE master SET security_on = -1")
        ' security_on 0 reads as off, and -1, Jet's True, reads as on.
        Assert.True(it.IsSecurityOn)
    End Sub
End Class
