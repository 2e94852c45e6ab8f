Imports System.Globalization
Imports System.IO
Imports System.Threading
Imports Evdavia.NET.ReportTreeInterfaces
Imports Xunit
Imports Excel = Microsoft.Office.Interop.Excel
Imports XLBI = Evdavia.XLBI

''' <summary>
''' A connector plug-in as its author writes one (a direct subclass of Base); its events are raised
''' as the connector's own program would raise them.
''' </summary>
Public Class DocumentConnector
    Inherits Global.Evdavia.NET.Integration.Excel.Base

    ''' <summary>
    ''' This subclass exists to raise GetDocumentComplete from VB.
    ''' </summary>
    Public Class Events
        Inherits MyExcelEvents
        ''' <summary>Raises GetDocumentComplete (VB raises no event declared in C#: its delegate field is called).</summary>
        Public Sub DocumentFetched(ByVal DocumentPath As String)
            ' This reads the non-public delegate field by name. If no handler was attached, the
            ' field is Nothing and the call throws, so the add-in must subscribe before the test
            ' raises the event.
            CType(GetType(MyExcelEvents).GetField("GetDocumentComplete", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(Me), [Delegate]).DynamicInvoke(DocumentPath)
        End Sub
    End Class

    ''' <summary>
    ''' An empty subclass is enough to supply the RibbonUI property's object.
    ''' </summary>
    Private Class Ribbon
        Inherits MyExcelRibbonUI
    End Class

    Private Class Workbook
        Inherits MyExcelWorkbookEvents
    End Class

    ''' <summary>
    ''' Each object is created once, so every property read returns the same instance. The add-in
    ''' subscribes to, and the test raises through, the same Events object.
    ''' </summary>
    Private ReadOnly mEvents As New Events
    Private ReadOnly mRibbon As New Ribbon
    Private ReadOnly mWorkbook As New Workbook

    Public Overrides ReadOnly Property ExcelEvents As Global.Evdavia.NET.Integration.Interfaces.IExcelEvents
        Get
            Return mEvents
        End Get
    End Property

    Public Overrides ReadOnly Property RibbonUI As Global.Evdavia.NET.Integration.Interfaces.IExcelRibbonUI
        Get
            Return mRibbon
        End Get
    End Property

    Public Overrides ReadOnly Property WorkbookEvents As Global.Evdavia.NET.Integration.Interfaces.IExcelWorkbookEvents
        Get
            Return mWorkbook
        End Get
    End Property
End Class

''' <summary>The jobs a user met when running the add-in under the host.</summary>
Partial Public Class ZenlaLinTests

    <Fact>
    Public Sub RemovingAnInstructionFromAllTreesLeavesEachTreeInItsOwnFile()
        Dim strFolder As String = Path.Combine(Path.GetTempPath(), "trees-" & Guid.NewGuid.ToString)
        ' The trees are kept as files in the repository folder named by the workbook.
        OpenBook("trees.xlsx", Sub(b) b.Names.Add("ENG_BI_REPOS_PATH", "=""" & strFolder & """"))
        Dim trees As New ReportTreeManager(GetReportingTreesPath())
        Dim root As New ReportTreeEntity("1", "Group") With {.DistributionDirective = "Monthly; Board"}
        root.AddChild(New ReportTreeEntity("2", "Sales") With {.DistributionDirective = "Monthly"})
        trees.SaveReportTree(root, "Company")

        ' The name is given with its .rul extension and removed from every directive list. The
        ' root's "Monthly; Board" becomes "Board", and the child's "Monthly" becomes "".
        DeleteDirectiveFromAllFoundReportingTrees("Monthly.rul")

        ' The list still holds exactly "Company": the tree was rewritten in its own file, not
        ' split or duplicated.
        Assert.Equal({"Company"}, trees.GetTreeList())
        Dim saved As ReportTreeEntity = trees.GetExistingReportingTree("Company")
        Assert.Equal("Board", saved.DistributionDirective)
        Assert.Equal("", CType(saved.Children(0), ReportTreeEntity).DistributionDirective)
    End Sub

    <Fact>
    Public Sub RemovingAnInstructionFromAllTreesKeptInTheWorkbookSavesThemThere()
        ' This book has no repository name, so its trees are stored inside the workbook itself.
        OpenBook("wbtrees.xlsx", Sub(b)
                                     Dim inBook As New ReportTreeManager(b)
                                     inBook.SaveReportTree(New ReportTreeEntity("1", "Group") With {.DistributionDirective = "Monthly; Board"}, "Company")
                                     inBook.SaveReportTree(New ReportTreeEntity("1", "Region") With {.DistributionDirective = "Weekly"}, "Regions")
                                 End Sub)

        DeleteDirectiveFromAllFoundReportingTrees("Monthly.rul")

        Dim trees As New ReportTreeManager(App.ActiveWorkbook)
        Assert.Equal("Board", trees.GetExistingReportingTree("Company").DistributionDirective)
        ' A tree without the removed directive comes through unchanged.
        Assert.Equal("Weekly", trees.GetExistingReportingTree("Regions").DistributionDirective)
    End Sub

    <Fact>
    Public Sub SendNowSavesEachSheetWithTheInstructionItIsLinkedTo()
        Dim strFolder As String = Path.Combine(Path.GetTempPath(), "send-" & Guid.NewGuid.ToString)
        ' North and East are linked to Board, and South to Monthly.
        Dim book = OpenBook("send.xlsx", Sub(b)
                                             b.Names.Add("ENG_BI_REPOS_PATH", "=""" & strFolder & """")
                                             b.Worksheets(1).Name = "North"
                                             b.Worksheets.Add(After:=b.Worksheets(1)).Name = "South"
                                             b.Worksheets.Add(After:=b.Worksheets(2)).Name = "East"
                                             Dim info As New Global.Evdavia.NET.Publishing.WorkbookPublishingInfo(b)
                                             For Each link In {"North|Board", "South|Monthly", "East|Board"}
                                                 info.PublishingDirectiveLinks.Add(New Global.Evdavia.NET.Publishing.WorksheetPublishingDirectiveLink With {.SheetName = link.Split("|"c)(0), .PublishingDirectiveName = link.Split("|"c)(1)})
                                             Next
                                             info.Save()
                                         End Sub)
        Directory.CreateDirectory(GetPublishingDirectivePath())
        For Each strName In {"Board", "Monthly"}
            Dim pd As New Global.Evdavia.NET.Publishing.PublishingDirective
            pd.DirectoryDirective.isEnabled = True
            pd.DirectoryDirective.Location = Directory.CreateDirectory(Path.Combine(strFolder, strName)).FullName
            ' Each directive writes into its own folder under strFolder. With
            ' DistributeSeparateDocs, each linked sheet is saved as its own file, named like
            ' "Report_North.xlsx".
            pd.DirectoryDirective.FileDetails = New Global.Evdavia.NET.Publishing.FileOutput With {.FileName = "Report", .DistributeSeparateDocs = True, .Format = New Global.Evdavia.NET.Publishing.Interfaces.eFileFormatInfo(Global.Evdavia.NET.Publishing.Interfaces.eFileFormat.eXLSX)}
            Using s = File.Create(GetPublishingDirectivePath() & strName & ".rul")
                ' Directives are stored as XML files named after the directive with a .rul
                ' extension, the name the sheet links use.
                Call New Xml.Serialization.XmlSerializer(GetType(Global.Evdavia.NET.Publishing.PublishingDirective)).Serialize(s, pd)
            End Using
        Next

        DistributeReports(book)

        ' The file names are sorted because Directory.GetFiles returns them in no guaranteed
        ' order.
        Assert.Equal({"Report_East.xlsx", "Report_North.xlsx"}, Directory.GetFiles(Path.Combine(strFolder, "Board")).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f))
        Assert.Equal({"Report_South.xlsx"}, Directory.GetFiles(Path.Combine(strFolder, "Monthly")).Select(Function(f) Path.GetFileName(f)))
    End Sub

    <Fact>
    Public Sub AQuickGenerateItemAddedWhileRunningIsClickedAsAHostMacro()
        ' The ribbon's fixed buttons are already registered as host macros before any workbook is
        ' opened.
        Assert.True(App.Macros.ContainsKey("EvdaviaRibbon.btnServerSettings"))
        OpenBook("quick.xlsx", Sub(b) Call New XLBI.ReportDefinition With {.Name = "Sales"}.SaveToWorkbook(b))
        ' LoadGenerateMenu returns True when the active workbook has layouts, and adds one macro
        ' per layout name.
        Assert.True(LoadGenerateMenu(Ribbon.menuGenerate))
        ' The item runs the layout's generation, which the licence check (in force) refuses for this workbook.
        Dim ex = Assert.Throws(Of Reflection.TargetInvocationException)(Function() App.Run("EvdaviaRibbon.menuGenerate.Sales"))
        Assert.IsType(Of XLBI.GenieWorkbookNotLicensedException)(ex.InnerException)
        ' Opening a book with no layouts makes it active. The menu then reports no layouts and its
        ' Sales macro is removed.
        OpenBook("none.xlsx", Sub(b)
                              End Sub)
        Assert.False(LoadGenerateMenu(Ribbon.menuGenerate))
        Assert.False(App.Macros.ContainsKey("EvdaviaRibbon.menuGenerate.Sales"))
    End Sub

    <Fact>
    Public Sub DrillDownsLanguageIsEnglishUnderACLocale()
        Dim culture As CultureInfo = Thread.CurrentThread.CurrentUICulture
        ' The invariant culture's two-letter language code is "iv", yet the language code handed
        ' on is still "en".
        Thread.CurrentThread.CurrentUICulture = CultureInfo.InvariantCulture
        Try
            Assert.Equal("en", GetLanguageCodeFromExcel())
        Finally
            Thread.CurrentThread.CurrentUICulture = culture
        End Try
    End Sub

    <Fact>
    Public Sub AConnectorBesideTheAddInIsLoadedAndItsEventsReachTheAddIn()
        ' The add-in's base folder (its own, as under Office) holds the plug-in: this test assembly and its .excelconfig.
        Dim strConfig As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ZenlaLin.Tests.excelconfig")
        ' An empty config file is enough for the test assembly to be found as a plug-in.
        File.WriteAllText(strConfig, "")
        Dim strDocument As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid.ToString & "-fetched.xlsx")
        ' The document is made and saved in a separate Excel instance and is not opened in App.
        ' Only the event can open it there.
        Call New Excel.Application().Workbooks.Add().SaveAs(strDocument)
        Try
            Ribbon.LoadExcelIntegrationLibraries()
            ' Single fails unless exactly one bridge was loaded.
            Dim bridge = Globals.ThisAddIn.ExcelBridges.Single()
            Try
                Assert.Equal(GetType(DocumentConnector).FullName, bridge.GetType().FullName)
                ' This is a late-bound call through CObj, because the interface has no
                ' DocumentFetched. The add-in's handler opens the document and makes it the active
                ' workbook.
                CObj(bridge.ExcelEvents).DocumentFetched(strDocument)
                Assert.Equal(strDocument, App.ActiveWorkbook.FullName)
            Finally
                ' The bridge is removed so later tests see no loaded plug-in.
                Globals.ThisAddIn.ExcelBridges.Remove(bridge)
            End Try
        Finally
            ' The config is deleted so later loads find no plug-in beside the add-in.
            File.Delete(strConfig)
        End Try
    End Sub
End Class
