Imports System.IO
Imports ExcelDna.Integration
Imports Sage.BI.ExcelFunctions
Imports Xunit
Imports Excel = Microsoft.Office.Interop.Excel

''' <summary>
''' The add-in started once, as the host starts it: Excel-DNA's loader registers its commands, then AutoOpen runs with
''' the Pastel plug-in (SagePastelExcelFunctions.dll beside its .rdaconfig and .dat) in the add-in's folder.
''' </summary>
Friend Module Host
    ''' <summary>
    ''' The add-in assembly's folder: every file the setup writes goes here, beside the add-in.
    ''' </summary>
    Friend ReadOnly Folder As String = Path.GetDirectoryName(GetType(ThisAddIn).Assembly.Location)
    Friend ReadOnly DefaultStrings As String = Path.Combine(Folder, "Sage.BI.ExcelFunctions.dat")
    Private mApp As Excel.Application

    Friend ReadOnly Property App As Excel.Application
        Get
            ' Built on first use only, so each test that touches App shares one Excel and one
            ' started add-in.
            If mApp Is Nothing Then
                ' One key,value pair per line; %1 is filled when the string is used, so a refused
                ' licence shows as "#ERROR: not licensed".
                File.WriteAllText(DefaultStrings, "LABEL_EXCEL_ADDINSMENU_RDA_TITLE,Report Designer" & vbLf &
                                  "ERR_FUNCTIONERROR_EXCEL_CELL_MESSAGE,#ERROR: %1" & vbLf &
                                  "ERR_REPORT_DESIGNER_NOT_LICENSED,not licensed" & vbLf &
                                  "ERR_ACCOUNT_SET_DOESNT_EXIST,no account set %1")
                ' One dimension table, Settings, whose CompanyName and CurrentFiscalYear columns
                ' come from the data source columns Company and Year, which the licence test
                ' builds as named ranges.
                File.WriteAllText(Path.Combine(Folder, "SagePastelExcelFunctions.rdaconfig"),
                    "<configuration><datamodel><dimensiontables><dimensiontable name=""Settings"" datasourcename=""Settings""><columns>" &
                    "<column name=""CompanyName"" datasourcecolumn=""Company"" /><column name=""CurrentFiscalYear"" datasourcecolumn=""Year"" />" &
                    "</columns></dimensiontable></dimensiontables><measuretables /></datamodel></configuration>")
                File.WriteAllText(Path.Combine(Folder, "SagePastelExcelFunctions.dat"), "FUNCTIONS_CATEGORY,Pastel")
                mApp = New Excel.Application()
                ' The files and this AppDomain slot are in place before the add-in is registered
                ' and AutoOpen runs.
                AppDomain.CurrentDomain.SetData("Excel.Application", mApp)
                ExcelIntegration.RegisterAddIn(GetType(ThisAddIn).Assembly)
                Call New ThisAddIn().AutoOpen()
            End If
            Return mApp
        End Get
    End Property

    ''' <summary>A new workbook, made with events off so the add-in first sees it when a function runs in it.</summary>
    Friend Function NewWorkbook(ByVal ParamArray names() As String) As Excel.Workbook
        ' Names come in name, value pairs, so the count must be even: with ("A", "=1", "B") the
        ' loop reaches names(3) and fails.
        App.EnableEvents = False
        Dim wb As Excel.Workbook = App.Workbooks.Add()
        For i As Integer = 0 To names.Length - 1 Step 2
            wb.Names.Add(names(i), names(i + 1))
        Next
        App.EnableEvents = True
        Return wb
    End Function
End Module

Public Class AddInTests

    <Fact>
    Public Sub AutoOpenRegistersThePlugInsFunctionsAndTheMenus()
        Dim app = Host.App
        ' The plug-in's [ExcelFunction] methods are worksheet functions; the add-in's own macros are commands.
        Assert.True(app.Macros.ContainsKey("CurrentYearPastel"))
        Assert.True(app.Macros.ContainsKey("GLActualPastel"))
        Assert.True(app.Macros.ContainsKey("DrillDown2"))
        ' The popup is looked for only after a worksheet function has run in a new workbook.
        Host.NewWorkbook()
        app.Evaluate("=CurrentYearPastel(""C1"")")
        Dim popup = app.CommandBars(1).Controls.Cast(Of Microsoft.Office.Core.CommandBarControl).Single(Function(c) c.Caption = "Report Designer")
        ' The menu's tag is compared as fixed text.
        Assert.Equal("b7a5bbf9-5eb0-4e9d-b770-7b3db7106048", popup.Tag)
    End Sub

    <Fact>
    Public Sub AFunctionInAWorkbookWithoutItsDataSheetsGivesNA()
        ' A repository path but no Settings data, so the function gives #N/A.
        Host.NewWorkbook("ENG_BI_REPOS_PATH", Path.GetTempPath())
        Assert.Equal(ExcelError.ExcelErrorNA, Host.App.Evaluate("=CurrentYearPastel(""C1"")"))
    End Sub

    <Fact>
    Public Sub AnUnlicensedWorkbookIsRefusedThoughItHoldsTheData()
        ' Two cases, no licence names at all and a pair of licence names, and both must be
        ' refused.
        For Each licence In {New String() {}, New String() {"ENG_BI_LBI", "=""KEY1""", "ENG_BI_TL", "=""XLGENIELICENSED"""}}
            Dim wb = Host.NewWorkbook(New String() {"ENG_BI_REPOS_PATH", Path.GetTempPath()}.Concat(licence).ToArray())
            Dim ws As Excel.Worksheet = wb.Sheets.Add()
            ws.Name = "Settings"
            ' Header row Company, Year and one data row; RawData spans both rows while Company and
            ' Year are whole columns.
            ws.Range("A1:B2").Value = New Object(,) {{"Company", "Year"}, {"C1", 2024}}
            ws.Names.Add("RawData", "=Settings!$A$1:$B$2")
            ws.Names.Add("Company", "=Settings!$A:$A")
            ws.Names.Add("Year", "=Settings!$B:$B")
            Assert.Equal("#ERROR: not licensed", Host.App.Evaluate("=CurrentYearPastel(""C1"")"))
        Next
    End Sub

    <Fact>
    Public Sub AccountSetsAreKeptBesideTheWorkbooksMetadataAndUsedInLinks()
        ' A folder name that does not exist yet, new for each run.
        Dim metadata = Path.Combine(Path.GetTempPath(), "efmeta" & Guid.NewGuid().ToString("N"))
        Host.NewWorkbook("ENG_BI_REPOS_PATH", metadata)
        Dim manager = ThisAddIn.CurrentWBAccSetManager
        manager.SaveAccountSet(New GLAccountSet("", "Sales", "sales accounts", "4000:4999 - 4500"))
        ' Joined with no separator, so GetAccountSetsPath is expected to end with one.
        Assert.True(File.Exists(manager.GetAccountSetsPath(ThisAddIn.CurrentWorkbook) & "Sales.set"))

        Dim reread As New AccountSetManager(ThisAddIn.CurrentWorkbook)
        ' A second manager reads the set back from disk, and "SALES" finds the set saved as
        ' "Sales".
        Assert.Equal("sales accounts", reread.GetAccountSet("SALES").AccountSetDescription)
        Dim balances As New Dictionary(Of String, Double) From {{"4000:4999", 100}, {"4500", 30}, {"1000", 5}}
        Dim balance As Func(Of GLLinkOperand, Double) = Nothing
        ' An account set is evaluated through its own link using this same function: Sales is 100
        ' - 30 = 70, so the link gives 70 - 5 = 65.
        balance = Function(op) If(TypeOf op Is GLAccountSet, DirectCast(op, GLAccountSet).Evaluate(balance), balances(op.Text.Trim()))
        Assert.Equal(65.0, New GLLinkExpression("SET(Sales) - 1000").Evaluate(balance))

        ' The message is ERR_ACCOUNT_SET_DOESNT_EXIST with %1 replaced by the name asked for.
        Dim ex = Assert.Throws(Of Exception)(Sub() reread.GetAccountSet("Costs"))
        Assert.Equal("no account set Costs", ex.Message)
        Directory.Delete(metadata, True)
    End Sub
End Class
