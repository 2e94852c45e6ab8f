Imports System.IO
Imports Microsoft.Win32
Imports Xunit
Imports ZaldeTia.Evdavia

''' <summary>
''' Runs the installer's Main in this process. CasPol.exe's stand-in sits under %SystemRoot%\Microsoft.NET\Framework\v4.0.30319,
''' certmgr.exe's beside these tests and in the -PATH folder; both append their calls to the file named by STUB_LOG.
''' </summary>
Public Class InstallerTests

    ''' <summary>
    ''' Work is a new temp folder for each test run, because the GUID in its name makes it unique.
    ''' Its registry, framework folder and logs therefore start empty. It is shared by every test in
    ''' the class, so anything one test writes stays visible to the next.
    ''' </summary>
    Private Shared ReadOnly Work As String = Path.Combine(Path.GetTempPath(), "zt" & Guid.NewGuid().ToString("N"))
    ''' <summary>
    ''' Setup holds the certmgr.exe copy. SwitchesChooseTheStepsThatRun passes it as -PATH, and
    ''' expects the .cer paths built from it.
    ''' </summary>
    Private Shared ReadOnly Setup As String = Path.Combine(Work, "setup")

    ''' <summary>
    ''' The shared constructor runs once, before any test touches the class. So the environment
    ''' variables, folders and copied executables are in place before the first Main call and before
    ''' the registry is first used.
    ''' </summary>
    Shared Sub New()
        ' Mono keeps its machine registry here; set before this process first touches the registry.
        Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", Path.Combine(Work, "registry"))
        ' Changing SystemRoot affects only this process. The framework folder below is created
        ' under the new value, so CasPol.exe is found under Work rather than under the real
        ' Windows folder.
        Environment.SetEnvironmentVariable("SystemRoot", Path.Combine(Work, "Windows"))
        Dim framework As String = Path.Combine(Work, "Windows", "Microsoft.NET", "Framework", "v4.0.30319")
        ' The folders are created before copying because File.Copy does not create missing
        ' directories.
        Directory.CreateDirectory(framework)
        Directory.CreateDirectory(Setup)
        ' Both executables come from the test output folder. The copies cannot collide with
        ' existing files, because Work was just created.
        File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "CasPol.exe"), Path.Combine(framework, "CasPol.exe"))
        File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "certmgr.exe"), Path.Combine(Setup, "certmgr.exe"))
    End Sub

    ''' <summary>Runs Main with the switches (console input empty) and returns the stand-in calls it made, arguments joined by spaces.</summary>
    Private Shared Function Run(log As String, output As StringWriter, ParamArray args() As String) As String()
        ' STUB_LOG is reset on each call, so every Run appends to the log its caller chose.
        Environment.SetEnvironmentVariable("STUB_LOG", log)
        Dim before As Integer = If(File.Exists(log), File.ReadAllLines(log).Length, 0)
        ' With empty input, any read from Console.In returns at once with no data, so the test
        ' never waits on a user.
        Console.SetIn(New StringReader(""))
        ' Output is captured so tests can check what Main printed. A bare run prints nothing; a
        ' run with switches ends with the key prompt.
        Console.SetOut(output)
        Try
            modMain.Main(args)
        Finally
            ' This is in Finally so that later writes reach the real standard output even if Main
            ' throws. AutoFlush makes those writes appear without an explicit Flush.
            Console.SetOut(New StreamWriter(Console.OpenStandardOutput()) With {.AutoFlush = True})
        End Try
        ' When no log file exists, no tool was launched.
        ' TrustSwitchesSetThePromptingLevelsAndRunNoTool relies on this empty result.
        If Not File.Exists(log) Then Return New String() {}
        ' Earlier runs' lines are skipped. Tab separators become spaces, so each call reads as a
        ' command line, such as "CasPol.exe -pp off".
        Return File.ReadAllLines(log).Skip(before).Select(Function(l) l.Replace(vbTab, " ")).ToArray()
    End Function

    Private Shared Function NewLog() As String
        ' Only the name is made here, not the file; Run copes with the file being absent.
        Return Path.Combine(Work, Guid.NewGuid().ToString("N") & ".log")
    End Function

    <Fact>
    Public Sub BareRunAddsTheCodeGroupsCasPolDoesNotList()
        ' A fresh log keeps this test's count of 6 calls free of other tests' calls.
        Dim log As String = NewLog()
        Dim output As New StringWriter()
        Dim calls() As String = Run(log, output)
        Assert.Equal(6, calls.Length)
        Assert.Equal({"CasPol.exe -pp off", "CasPol.exe -ld"}, calls.Take(2))
        Assert.StartsWith("CasPol.exe -machine -addgroup 1 -pub -hex 308203BE", calls(2))
        Assert.EndsWith(" FullTrust -n Evdavia", calls(2))
        Assert.Equal("CasPol.exe -ld", calls(3))
        ' The second group added in the same run takes the suffix 1 on its name.
        Assert.EndsWith(" FullTrust -n Evdavia1", calls(4))
        Assert.Equal("CasPol.exe -pp on", calls(5))
        ' A run with no switches prints nothing at all, not even the key prompt.
        Assert.Equal("", output.ToString())

        ' Listed now, so a second run adds nothing.
        Assert.Equal({"CasPol.exe -pp off", "CasPol.exe -ld", "CasPol.exe -ld", "CasPol.exe -pp on"}, Run(log, output))
    End Sub

    <Fact>
    Public Sub SwitchesChooseTheStepsThatRun()
        Dim output As New StringWriter()
        ' The -PATH value is wrapped in quotes. The expected paths below are the folder plus a
        ' backslash plus the file name.
        Dim calls() As String = Run(NewLog(), output, "-V", "-I", "-VERI", "-AUDITOR", "-NAcme", "-PATH""" & Setup & """")
        Dim dir As String = Setup & "\"
        Assert.Equal({"certmgr.exe -add " & dir & "thawteRoot.cer -c -s -r localMachine Root",
                      "certmgr.exe -add " & dir & "thawteIntermediate.cer -c -s -r localMachine CA",
                      "certmgr.exe -add " & dir & "evdavia_digital_cert.cer -c -s -r localMachine TrustedPublisher"}, calls.Take(3))
        ' This is the tenth call. Calls 4 to 9 are checked only through the group names collected
        ' below.
        Assert.Equal("certmgr.exe -add " & dir & "EvdaviaVerisign.cer -c -s -r localMachine TrustedPublisher", calls(9))
        ' Each -addgroup call is reduced to the text after its last " -n ", which is the group's
        ' name. For example, "... FullTrust -n Evdavia1" gives "Evdavia1".
        Dim groups = calls.Where(Function(c) c.Contains("-addgroup")).Select(Function(c) c.Substring(c.LastIndexOf(" -n ") + 4))
        ' The -N value replaces the default group name, and -VERI adds two more names built from
        ' it.
        Assert.Equal({"Acme", "Acme1", "Acme2014VERI", "Acme2017VERI"}, groups)
        Assert.EndsWith("Press Any Key" & Environment.NewLine, output.ToString())

        ' -AUDITOR writes this key. Under Mono it lands in the registry folder set in the shared
        ' constructor.
        Using key As RegistryKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Office\15.0\User Settings\BIAuditor\Create\Software\Microsoft\Office\Excel\Addins\BIAuditor")
            Assert.Equal("C:\Program Files\Common Files\BIAuditor\AuditorVSTO.vsto|vstolocal", key.GetValue("Manifest"))
        End Using
    End Sub

    <Fact>
    Public Sub ExcelSwitchWritesTheAddInEntriesForEachOfficeVersion()
        Run(NewLog(), New StringWriter(), "-EXCEL")
        ' -EXCEL writes the same add-in entries under each of the three Office version keys.
        For Each version As String In {"12.0", "14.0", "15.0"}
            Dim settings As String = "SOFTWARE\Microsoft\Office\" & version & "\User Settings\BIGenerator\"
            Assert.Equal(1, Registry.LocalMachine.OpenSubKey(settings).GetValue("Count"))
            Using key As RegistryKey = Registry.LocalMachine.OpenSubKey(settings & "Create\Software\Microsoft\Office\Excel\Addins\BIGenerator")
                Assert.Equal(3, key.GetValue("LoadBehavior"))
                Assert.Equal(1, key.GetValue("CommandLineSafe"))
                Assert.Equal("BI Generator", key.GetValue("FriendlyName"))
                Assert.Equal("C:\Program Files\Common Files\BIGenerator\ZenlaLin.vsto|vstolocal", key.GetValue("Manifest"))
            End Using
        Next
        ' Inclusion entries sit under GUID-named subkeys. Only 12.0 and 14.0 are checked for
        ' values.
        Dim inclusion As String = "\User Settings\BIGenerator\Create\Software\Microsoft\VSTO\Security\Inclusion\"
        Assert.Equal("file:///C:/Program Files/Common Files/BIGenerator/ZenlaLin.vsto",
                     Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Office\12.0" & inclusion & "499d863f-4081-4f75-82e5-90e2522ce4b2").GetValue("Url"))
        Assert.StartsWith("<RSAKeyValue>", Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Office\14.0" & inclusion & "7aa55fe4-a7f8-488c-8340-47a02456356b").GetValue("PublicKey"))
        ' TrimEnd turns the path into the Inclusion key itself. OpenSubKey returns Nothing when
        ' the key is missing, so 15.0 must get no Inclusion key.
        Assert.Null(Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Office\15.0" & inclusion.TrimEnd("\"c)))
    End Sub

    <Fact>
    Public Sub TrustSwitchesSetThePromptingLevelsAndRunNoTool()
        Dim log As String = NewLog()
        Dim levels As String = "SOFTWARE\MICROSOFT\.NETFramework\Security\TrustManager\PromptingLevel"

        ' -I is given as well, yet the run launches no tool; -TRUSTALL sets all five zones to
        ' Enabled.
        Assert.Empty(Run(log, New StringWriter(), "-I", "-TRUSTALL"))
        Using key As RegistryKey = Registry.LocalMachine.OpenSubKey(levels)
            For Each zone As String In {"MyComputer", "LocalIntranet", "Internet", "TrustedSites", "UntrustedSites"}
                Assert.Equal("Enabled", key.GetValue(zone))
            Next
        End Using

        ' The same log is reused, so only calls from this second run would count. -TRUSTRESET sets
        ' Internet back to AuthenticodeRequired but leaves TrustedSites at Enabled.
        Assert.Empty(Run(log, New StringWriter(), "-TRUSTRESET", "-EXCEL"))
        Using key As RegistryKey = Registry.LocalMachine.OpenSubKey(levels)
            Assert.Equal("AuthenticodeRequired", key.GetValue("Internet"))
            Assert.Equal("Enabled", key.GetValue("TrustedSites"))
        End Using
    End Sub

End Class
