Imports System.Data.Common
Imports System.IO
Imports ALDATA
Imports Evdavia.NET.Integration.Interfaces
Imports Sage.BI.ExcelFunctions
Imports Xunit
Imports Excel = Microsoft.Office.Interop.Excel

''' <summary>
''' 031's transaction drill of an account cell as the Pastel plug-in sets it up (033's FinaliseActualDrillDown, reached
''' only behind the licence check): the product folder (ENG_BI_CORE_LOCATION) is the add-in's, with 019's SDK and a
''' LOAD.INI naming the licensor the SDK's tests load (TestLicensor); the metabase and the company's database are Jet files made here.
''' </summary>
Public Class TransactionDrillDownTests
    ''' <summary>
    ''' This name must match the report row that NewRepository inserts. Deleting that row later
    ''' makes the drill's lookup fail.
    ''' </summary>
    Private Const DrillReport As String = "Report Designer - GL Drill 1-0 (Pv14)"
    ''' <summary>
    ''' xUnit makes a new class instance per test, so each test works in its own temporary folder
    ''' holding both database files.
    ''' </summary>
    Private ReadOnly mstrRepos As String = Path.Combine(Path.GetTempPath(), "drill_" & Guid.NewGuid().ToString("N"))

    ''' <summary>
    ''' Creates the file under the test folder, opens it with the Jet OLE DB provider and runs the
    ''' script to build its tables.
    ''' </summary>
    Private Function NewDatabase(ByVal Name As String, ByVal Script As String) As CData
        File.WriteAllBytes(Path.Combine(mstrRepos, Name), New Byte() {})
        Dim data As New CData("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & Path.Combine(mstrRepos, Name) & ";")
        data.ExecTransaction(Script)
        Return data
    End Function

    ''' <summary>
    ''' OLE DB binds the ? placeholders by position, so Values must follow the column order in Sql.
    ''' A closed connection is reopened, which the later DELETE relies on after NewRepository
    ''' disconnected.
    ''' </summary>
    Private Shared Sub Exec(ByVal data As CData, ByVal Sql As String, ByVal ParamArray Values() As Object)
        Using cmd As DbCommand = data.Connection.CreateCommand()
            cmd.CommandText = Sql
            For Each v In Values
                Dim p = cmd.CreateParameter()
                p.Value = v
                cmd.Parameters.Add(p)
            Next
            If data.Connection.State <> ConnectionState.Open Then data.Connection.Open()
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    Private Function Drill(ByVal App As Excel.Application, Optional ByVal Account As String = "1000") As Excel.Worksheet
        Dim drillDown As New AccountTransactionDrillDownViaIntelligence(App, "ACME", DrillReport)
        drillDown.AddParameter("@CONAME@", "ACME")
        drillDown.AddParameter("@ACCOUNT@", Account)
        drillDown.AddParameter("@GLYEAR@", "2024")
        drillDown.AddParameter("@PERIOD@", "03")
        drillDown.Execute()
        Return App.ActiveSheet
    End Function

    ''' <summary>The company's transactions and the metabase whose drill-down report selects an account's in a period; returns the metabase.</summary>
    Private Function NewRepository() As CData
        Directory.CreateDirectory(mstrRepos)
        TestLicensor.Reset(mstrRepos)
        Dim company = NewDatabase("acme.db", "CREATE TABLE gl_transaction (account TEXT(20), period INTEGER, tx_date DATETIME, reference TEXT(20), amount DOUBLE)")
        ' For account 1000 in period 3, only INV1 and INV2 qualify. The account 2000 row and the
        ' period 4 row are there to be left out, and the account with an apostrophe is drilled by
        ' the second test.
        For Each row As Object() In {New Object() {"1000", 3, #3/9/2024#, "INV2", 50.5}, New Object() {"1000", 3, #3/5/2024#, "INV1", 100.0}, New Object() {"2000", 3, #3/5/2024#, "PAY1", -20.0}, New Object() {"1000", 4, #4/1/2024#, "INV3", 10.0}, New Object() {"O'Neil", 3, #3/6/2024#, "INV5", 7.0}}
            Exec(company, "INSERT INTO gl_transaction VALUES (?, ?, ?, ?, ?)", row)
        Next
        Dim metabase = NewDatabase("evdavia.svd", File.ReadAllText(Path.Combine(Host.Folder, "Metabase.sql")))
        ' The rows chain report 1 to entity 5, its container's SQL, connection info 3 and
        ' connection type 2. Tenant ACME's cache row gives the folder and file name for the
        ' format's %SERVER% and %CAT%, pointing at acme.db.
        Exec(metabase, "INSERT INTO report (id, name) VALUES (?, ?)", 1, DrillReport)
        Exec(metabase, "INSERT INTO report_entity (id, report_id, report_entity_type_id, entity_id) VALUES (?, ?, ?, ?)", 1, 1, 1, 5)
        Exec(metabase, "INSERT INTO container (id, connection_info_id, source) VALUES (?, ?, ?)", 5, 3,
             "SELECT tx_date AS [Date], reference AS [Reference], amount AS [Amount] FROM gl_transaction WHERE account = '@ACCOUNT@' AND period = @PERIOD@ ORDER BY tx_date")
        Exec(metabase, "INSERT INTO connection_info (id, connection_type_id) VALUES (?, ?)", 3, 2)
        Exec(metabase, "INSERT INTO connection_type (id, format) VALUES (?, ?)", 2, "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=%SERVER%\%CAT%")
        Exec(metabase, "INSERT INTO tenant (id, code) VALUES (?, ?)", 1, "ACME")
        Exec(metabase, "INSERT INTO tenant_conn_cache (tenant_id, conn_type_id, db_server, db_catalog) VALUES (?, ?, ?, ?)", 1, 2, mstrRepos, "acme.db")
        ' The connection is closed once the rows are in; Exec reopens it if it is used again.
        metabase.DisConnect()
        Return metabase
    End Function

    <Fact>
    Public Sub AnAccountCellDrillsToItsTransactionsInANewSheet()
        Dim metabase = NewRepository()
        Dim loadIni = Path.Combine(Host.Folder, "LOAD.INI")
        ' LOAD.INI goes into the shared host folder, so it is deleted in Finally even when an
        ' assertion fails.
        File.WriteAllText(loadIni, "[Main]" & vbCrLf & "Loader=ExcelFunctions.Tests.dll" & vbCrLf & "LoaderClass=ExcelFunctions.Tests.TestLicensor" & vbCrLf)
        Try
            ' ENG_BI_CORE_LOCATION is defined in the new workbook as a formula yielding the host
            ' folder as a quoted string.
            Dim book = Host.NewWorkbook("ENG_BI_CORE_LOCATION", "=""" & Host.Folder & """")
            Dim sheet = Drill(Host.App)
            Assert.Equal(StringResourceTable.GetStringByResourceID("LABEL_TRANSACTION_DRILLDOWN_SHEET_PREFIX"), sheet.Name)
            Assert.Equal({"Date", "Reference", "Amount"}, {sheet.Range("A1").Value, sheet.Range("B1").Value, sheet.Range("C1").Value})
            ' ORDER BY tx_date puts INV1 before INV2, and an empty B4 shows there is no third row.
            Assert.Equal({#3/5/2024#, "INV1", 100.0, #3/9/2024#, "INV2", 50.5},
                         {sheet.Range("A2").Value, sheet.Range("B2").Value, sheet.Range("C2").Value, sheet.Range("A3").Value, sheet.Range("B3").Value, sheet.Range("C3").Value})
            Assert.Null(sheet.Range("B4").Value)

            ' A cell whose drill-down report the metabase lacks gets its message, and no sheet.
            Exec(metabase, "DELETE FROM report WHERE id = ?", 1)
            ' The Exec above reopened the connection, so it is closed again before the drill.
            metabase.DisConnect()
            Dim count = book.Worksheets.Count
            ' The count taken first shows that the failed drill leaves no sheet behind.
            Dim ex = Assert.Throws(Of DrillDownException)(Sub() Drill(Host.App))
            Assert.Equal(StringResourceTable.GetStringByResourceID("ERR_DRILL_COULDNT_LOCATE_DRILLDOWN_REPORT", DrillReport), ex.Message)
            Assert.Equal(count, book.Worksheets.Count)
        Finally
            File.Delete(loadIni)
        End Try
    End Sub

    <Fact>
    Public Sub AnAccountWithAnApostropheDrillsToItsTransactions()
        NewRepository()
        Dim loadIni = Path.Combine(Host.Folder, "LOAD.INI")
        File.WriteAllText(loadIni, "[Main]" & vbCrLf & "Loader=ExcelFunctions.Tests.dll" & vbCrLf & "LoaderClass=ExcelFunctions.Tests.TestLicensor" & vbCrLf)
        Try
            Host.NewWorkbook("ENG_BI_CORE_LOCATION", "=""" & Host.Folder & """")
            ' The apostrophe falls inside the quoted @ACCOUNT@ literal. Only INV5 comes back, and
            ' B3 stays empty.
            Dim sheet = Drill(Host.App, "O'Neil")
            Assert.Equal({"INV5", Nothing}, {sheet.Range("B2").Value, sheet.Range("B3").Value})
        Finally
            File.Delete(loadIni)
        End Try
    End Sub
End Class
