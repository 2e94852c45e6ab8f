Imports System.IO
Imports System.IO.Pipes
Imports Xunit
Imports Excel = Microsoft.Office.Interop.Excel
Imports XLBI = Evdavia.XLBI

''' <summary>
''' The add-in as Excel runs it: started once (VSTO's start on the host stand-in), then workbooks
''' opened in that Excel and the ribbon's jobs run on them.
''' </summary>
Public Class ZenlaLinTests
    ''' <summary>
    ''' As a shared field, App is built once, when the class is first used, so every test here and
    ''' WizardHomeTests (through ZenlaLinTests.App) share one Excel with the add-in loaded a single
    ''' time.
    ''' </summary>
    Friend Shared ReadOnly App As Excel.Application = StartAddIn()

    Private Shared Function StartAddIn() As Excel.Application
        ' Alerts are off in this Excel, so its prompts don't wait for an answer while tests run.
        Dim host As New Excel.Application With {.DisplayAlerts = False}
        ' The host has a workbook open before the add-in is loaded, so the add-in starts with one
        ' already there.
        host.Workbooks.Add()
        ' Load takes the add-in's assembly and this Excel; afterwards
        ' Globals.ThisAddIn.Application is this host, which the first test checks with
        ' Assert.Same.
        Microsoft.Office.Tools.AddInBase.Load(GetType(ThisAddIn).Assembly, host)
        Return host
    End Function

    Private Shared ReadOnly Property Ribbon As EvdaviaRibbon
        Get
            ' Globals is read again on each get, so this always gives the ribbon of the loaded
            ' add-in.
            Return Globals.Ribbons.EvdaviaRibbon
        End Get
    End Property

    ''' <summary>A workbook file made with the given setup, opened in the add-in's Excel.</summary>
    Private Shared Function OpenBook(ByVal Name As String, ByVal Setup As Action(Of Excel.Workbook)) As Excel.Workbook
        ' The GUID keeps every test's file distinct in the temp folder, and Name ends the path, so
        ' its extension is what the .xltx test varies.
        Dim strFile As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid.ToString & "-" & Name)
        ' Setup runs in a separate Excel, so the add-in in App sees the workbook only when it is
        ' opened from the file.
        Dim book = New Excel.Application().Workbooks.Add()
        Setup(book)
        book.SaveAs(strFile)
        book.Close()
        Return App.Workbooks.Open(strFile)
    End Function

    ''' <summary>The layout generator's master data, the program path and a licence that does not unlock.</summary>
    Private Shared Sub GenieWorkbook(ByVal book As Excel.Workbook)
        ' ENG_BI_TL holds a string that is not a licence, so opening this workbook leaves the
        ' ribbon loaded but reporting Not Licensed.
        book.CustomXMLParts.Add("<ColumnSet/>")
        book.Names.Add("ENG_BI_EXE_FULL_PATH", "=""C:\BI\BIGenerator.exe""")
        book.Names.Add("ENG_BI_LBI", "=""0123456789""")
        book.Names.Add("ENG_BI_TL", "=""not a licence""")
    End Sub

    <Fact>
    Public Sub TheAddInStartsWithItsRibbonShowingNoReportLoaded()
        Assert.Same(App, Globals.ThisAddIn.Application)
        ' The tab is expected to have exactly eight groups at start.
        Assert.Equal(8, Ribbon.Tab1.Groups.Count)
        Assert.True(Ribbon.labNotLoaded.Visible)
        Assert.False(Ribbon.menuGenerate.Enabled)
        Assert.False(Ribbon.grpSageERPX3.Visible)
        Assert.Empty(Globals.ThisAddIn.ExcelBridges)
        ' The wizard button's handler must be registered as a macro by name once the add-in has
        ' started.
        Assert.True(App.Macros.ContainsKey("EvdaviaRibbon.btnLaunchWizard"))
    End Sub

    <Fact>
    Public Sub AnUnlicensedWorkbookIsRefused()
        OpenBook("genie.xlsx", AddressOf GenieWorkbook)
        Assert.True(Ribbon.Loaded)
        Assert.EndsWith("Not Licensed", Ribbon.labNotLoaded.Label)
        Assert.False(Ribbon.menuGenerate.Enabled)
        Assert.Throws(Of XLBI.GenieWorkbookNotLicensedException)(Sub() GenerateLayout("Sales"))
    End Sub

    <Fact>
    Public Sub AWorkbookNotOpenedAsXlsxOrXlsmLosesItsLicence()
        ' Opened from an .xltx, the licence names are gone while the program path name stays, as
        ' the three asserts below check.
        Dim book = OpenBook("genie.xltx", AddressOf GenieWorkbook)
        Assert.False(DoesNameExist("ENG_BI_LBI", book))
        Assert.False(DoesNameExist("ENG_BI_TL", book))
        Assert.True(DoesNameExist("ENG_BI_EXE_FULL_PATH", book))
    End Sub

    <Fact>
    Public Sub TheLayoutMenusListTheWorkbooksLayoutsByName()
        ' Layouts are saved as Sales then Budget, yet the menu lists Budget then Sales, so its
        ' items come sorted by name.
        OpenBook("layouts.xlsx", Sub(b)
                                     For Each strName In {"Sales", "Budget"}
                                         Call New XLBI.ReportDefinition With {.Name = strName}.SaveToWorkbook(b)
                                     Next
                                 End Sub)
        Dim menu = Globals.Factory.GetRibbonFactory().CreateRibbonMenu
        Assert.True(LoadGenerateMenu(menu))
        Assert.Equal({"Budget", "Sales"}, menu.Items.Select(Function(i) i.Label))
        ' Opening the empty workbook makes it the active one, so the same menu is reloaded from a
        ' book with no layouts: the load returns False and the items are cleared.
        OpenBook("empty.xlsx", Sub(b)
                               End Sub)
        Assert.False(LoadEditMenu(menu))
        Assert.Empty(menu.Items)
    End Sub

    <Fact>
    Public Sub TheChosenMonthIsKeptInTheWorkbookAndOnlyAMonthIsTaken()
        Dim book = OpenBook("month.xlsx", Sub(b)
                                          End Sub)
        Dim months As New ChangeMonth(book)
        Assert.Equal(12, months.Months.Count)
        months.CurrentMonth = months.Months(2)
        ' A fresh ChangeMonth over the same book reads back the month that was set, so the choice
        ' lives in the workbook and not in the object.
        Assert.Equal(months.Months(2), New ChangeMonth(book).CurrentMonth)
        Assert.Throws(Of ArgumentException)(Sub() months.CurrentMonth = "Smarch")
    End Sub

    <Fact>
    Public Sub WhatIfMovesARowGroupByAPercentageFromItsStartingValues()
        OpenBook("whatif.xlsx", Sub(b)
                                    Dim sheet As Excel.Worksheet = b.Sheets(1)
                                    sheet.Range("B1").Value = "Actual"
                                    sheet.Range("A2").Value = "Sales"
                                    sheet.Range("B2").Value = 200.0
                                    sheet.Range("A3").Value = "Costs"
                                    sheet.Range("B3").Value = 50.0
                                End Sub)
        ' The what-if screen's engine (cWhatIf.InitEngine) ends in GC.WaitForFullGCComplete, which Mono does not
        ' have (its error would show a message box), so the analyzer it drives is called here as it calls it.
        Dim sheet1 As Excel.Worksheet = App.ActiveSheet
        Dim analyzer As New XLBI.WhatIFAnalyzer(sheet1)
        Assert.Equal({"Sales", "Costs"}, analyzer.AnalyzableGroups.Select(Function(g) g.Description))
        Assert.Equal({"Actual"}, analyzer.AnalyzableColumns.Select(Function(c) c.Description))
        ' Example: B2 starts at 200. The group is moved by 10, then by 25 for the Actual column,
        ' and B2 ends at 250 = 200 × 1.25, not 275. So each move is taken from the starting value,
        ' and B3 (Costs) stays at 50.
        analyzer.WhatIFAnalyzeGroup(analyzer.AnalyzableGroups(0), 10)
        analyzer.WhatIFAnalyzeGroupColumn(analyzer.AnalyzableGroups(0), analyzer.AnalyzableColumns(0), 25)
        Assert.Equal(250.0, sheet1.Range("B2").Value)
        Assert.Equal(50.0, sheet1.Range("B3").Value)
    End Sub

    <Fact>
    Public Sub X3RibbonCommandsGoToTheBridgesPipe()
        Dim strPipe As String = "x3test_" & Guid.NewGuid.ToString("N")
        ' The server only reads; ReadToEnd returns once the client closes its end, so Result holds
        ' the whole message.
        Using server As New NamedPipeServerStream(strPipe, PipeDirection.In)
            Dim received = Threading.Tasks.Task.Run(Function()
                                                        server.WaitForConnection()
                                                        Return New StreamReader(server).ReadToEnd()
                                                    End Function)
            Call New ZenlaLintoSyracuseBridge.X3AddInIPCClient(strPipe).OnTableGrow(1)
            Assert.Equal("OnTableGrow|1", received.Result)
        End Using
    End Sub

    <Fact>
    Public Sub RemovingAnInstructionTakesOnlyItsSheetLinksOutOfTheWorkbook()
        Dim book = OpenBook("links.xlsx", Sub(b)
                                              Dim info As New Global.Evdavia.NET.Publishing.WorkbookPublishingInfo(b)
                                              info.PublishingDirectiveLinks.Add(New Global.Evdavia.NET.Publishing.WorksheetPublishingDirectiveLink With {.SheetName = "Sheet1", .PublishingDirectiveName = "Monthly"})
                                              info.PublishingDirectiveLinks.Add(New Global.Evdavia.NET.Publishing.WorksheetPublishingDirectiveLink With {.SheetName = "Sheet1", .PublishingDirectiveName = "Board"})
                                              info.Save()
                                          End Sub)
        ' Given "Monthly.rul", only the links to the Monthly instruction are removed, and the
        ' Board link on the same sheet stays.
        RemoveLinksFromWorkbook("Monthly.rul")
        Assert.Equal({"Board"}, New Global.Evdavia.NET.Publishing.WorkbookPublishingInfo(book).PublishingDirectiveLinks.Select(Function(l) l.PublishingDirectiveName))
    End Sub
End Class
