Imports System.IO
Imports System.IO.Pipes
Imports Sage.BI.ExcelFunctions.RDAtoRDBridge
Imports Xunit
Imports ZenlaLin.Evdavia.Engines
Imports Excel = Microsoft.Office.Interop.Excel
Imports XLBI = Evdavia.XLBI

''' <summary>
''' The layout designer's engine (cReportLayoutMetro) as the designer drives it, in the add-in started as ZenlaLinTests
''' starts it, on a workbook opened in its Excel; the spreadsheet functions add-in that it asks for its configuration
''' answers on its pipe.
''' </summary>
Public Class LayoutEngineTests
    ''' <summary>
    ''' App is set once, when the class is first used. Its initialiser starts the pipe server before
    ''' any test opens a workbook.
    ''' </summary>
    Private Shared ReadOnly App As Excel.Application = StartAddInAndRDAAddIn()

    Private Shared Function StartAddInAndRDAAddIn() As Excel.Application
        ' This forces the shared constructor of ZenlaLinTests to run first, so its setup is
        ' complete before Globals.ThisAddIn is read at the end of this function.
        Runtime.CompilerServices.RuntimeHelpers.RunClassConstructor(GetType(ZenlaLinTests).TypeHandle)
        ' The pipe name ends with this process's Id. The server allows one instance, so it serves
        ' one client at a time. Protocol.TransmissionMode keeps its mode the same as the client's.
        Dim server As New NamedPipeServerStream("RDASERVER_0bf6a1a8-6a88-4653-ab43-01fc8f248c93_" & Process.GetCurrentProcess().Id,
                                                PipeDirection.InOut, 1, Protocol.TransmissionMode)
        ' As 031's IPC server: one request and one answer per connection (its configuration, the size of all account detail).
        Dim loop1 As New Threading.Thread(Sub()
                                              Do
                                                  ' WaitForConnection blocks until a client connects.
                                                  ' Each pass of the loop serves exactly one request.
                                                  server.WaitForConnection()
                                                  Try
                                                      Dim request As Request = Protocol.GetRequest(server)
                                                      ' A request for the configuration text gets the XML,
                                                      ' which offers two parameters. Every other request
                                                      ' type gets "2048". Period carries a fiscal-time
                                                      ' lookup, and the first test shows such a parameter
                                                      ' is left out of the group-by fields.
                                                      Dim strAnswer As String = If(request.RequestType = Request.RequestTypes.GetConfigFileText,
                                                          "<configuration><masterparameters><parameters><parameter name=""Year"" displayname=""Year"" />" &
                                                          "<parameter name=""Period"" displayname=""Period"" lookup=""Type:FiscalTimeSelect"" /></parameters></masterparameters></configuration>", "2048")
                                                      ' WaitForPipeDrain blocks until the client has read
                                                      ' the whole answer, so the Disconnect below cannot
                                                      ' drop unread bytes.
                                                      Dim bytes As Byte() = Protocol.MakeResponseMessage(Response.ResponseTypes.SUCCESS, strAnswer)
                                                      server.Write(bytes, 0, bytes.Length)
                                                      Protocol.WaitForPipeDrain(server)
                                                  Catch ex As IOException
                                                      ' the client went away
                                                  End Try
                                                  ' Disconnect runs after every connection, including
                                                  ' one that ended in an IOException. Without it the
                                                  ' next WaitForConnection could not accept a new
                                                  ' client.
                                                  server.Disconnect()
                                              Loop
                                          End Sub) With {.IsBackground = True}
        loop1.Start()
        Return Globals.ThisAddIn.Application
    End Function

    ''' <summary>
    ''' A workbook with a data sheet (its columns are names), the layout generator's column set, the row set Income
    ''' and a licence that does not unlock, opened in the add-in's Excel.
    ''' </summary>
    Private Shared Function OpenGenieBook() As Excel.Workbook
        ' The book is built in a separate Excel instance, saved and closed. It is then opened in
        ' App, so the add-in sees an ordinary file being opened.
        Dim strFile As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid.ToString & "-layouts.xlsx")
        Dim book = New Excel.Application().Workbooks.Add()
        Dim sheet As Excel.Worksheet = book.Worksheets(1)
        sheet.Range("A1:C1").Value = {"AccNo", "AccDesc", "Actual"}
        sheet.Range("A2:C2").Value = {"4000", "Sales", 100.0}
        sheet.Range("A3:C3").Value = {"5000", "Costs", 60.0}
        ' Each header names its column's two data cells. For example, "Actual" names C2:C3.
        For intColumn As Integer = 1 To 3
            book.Names.Add(sheet.Cells(1, intColumn).Value, sheet.Range(sheet.Cells(2, intColumn), sheet.Cells(3, intColumn)))
        Next
        ' AccNo is both the account number and the identifier column. Actual's function
        ' BAL(@@DIMENSION::AccNo@@) is rendered per row; on row 4 it becomes =BAL($A4).
        book.CustomXMLParts.Add("<ColumnSet accountnumbercolumnname=""AccNo"" accountdesccolumnname=""AccDesc""><identifiercolumns><column name=""AccNo"" /></identifiercolumns>" &
                                "<datacolumns><column name=""AccNo"" /><column name=""AccDesc"" /><column name=""Actual"" dwtype=""measure"" dwfunction=""=BAL(@@DIMENSION::AccNo@@)"" /></datacolumns></ColumnSet>")
        Dim rows As XLBI.RowSet = New XLBI.RowSetManager(book).GetNewRowSet("Income")
        ' Rows are tied together by their row codes. The calc row "@S@-@C@" subtracts Costs (C)
        ' from Sales (S). Costs' SwitchSign is rendered as "* -1".
        rows.AddRow(New XLBI.RowSetDataRow("Sales", "4000", XLBI.RowSetDataRow.DataLinkTypes.rule, "") With {.RowCode = "S"})
        rows.AddRow(New XLBI.RowSetDataRow("Costs", "5000", XLBI.RowSetDataRow.DataLinkTypes.rule, "") With {.RowCode = "C", .SwitchSign = True})
        rows.AddRow(New XLBI.RowSetCalcRow("Profit", "@S@-@C@") With {.RowCode = "P"})
        rows.SaveToWorkbook(book)
        book.Names.Add("ENG_BI_LBI", "=""0123456789""")
        book.Names.Add("ENG_BI_TL", "=""not a licence""")
        book.SaveAs(strFile)
        book.Close()
        Return App.Workbooks.Open(strFile)
    End Function

    ''' <summary>A new layout as the designer makes one: row set and its rows, left and measure columns, a calculation, a filter.</summary>
    Private Shared Function NewProfitLayout() As cReportLayoutMetro
        ' InitEngine with True starts a new layout. Each test opens its workbook before calling
        ' this, so that book is the one the engine works on.
        Dim engine As New cReportLayoutMetro
        engine.InitEngine("Profit", True)
        engine.ReloadRowSet("Income", "Income")
        ' This adds a custom column named Double, computed as Actual*2 and shown as "Double
        ' Actual". On row 4 it renders as =IFERROR($C4*2, 0).
        engine.SaveCalculation("Actual*2", "Double", "Double Actual", True, False, False)
        engine.LeftColumns.Add(New ReportColumnSimple("AccNo", ReportColumnSimple.eReportColumnSimpleType.Normal))
        engine.LeftColumns.Add(New ReportColumnSimple("AccDesc", ReportColumnSimple.eReportColumnSimpleType.Normal))
        engine.MeasureColumns.Add(New ReportColumnSimple("Actual", ReportColumnSimple.eReportColumnSimpleType.Normal))
        engine.MeasureColumns.Add(New ReportColumnSimple("Double", ReportColumnSimple.eReportColumnSimpleType.Normal))
        For Each row In engine.DataRows.Concat(engine.CustomRows)
            engine.Rows.Add(New ReportColumnSimple(row.Name, ReportColumnSimple.eReportColumnSimpleType.Normal))
        Next
        engine.FilterField = "AccNo"
        engine.FilterValues.Add("4000")
        ' The save must succeed. It is what puts "Profit" into the workbook's list of layouts.
        Assert.True(engine.SaveLayout(True))
        Return engine
    End Function

    ''' <summary>
    ''' 017's render steps after RenderReport's licence check, with the state its Initiliase leaves (whose parameter
    ''' set asks Excel's window for its process): the layout's rows in its order.
    ''' </summary>
    Private Shared Sub RenderBehindLicenceCheck(book As Excel.Workbook, layoutName As String)
        Dim renderer As New XLBI.RDAExcelReportRenderer
        Dim def As New XLBI.ReportDefinition
        ' The definition and the master row set are read back from the workbook. The master set is
        ' named by the first vertical group-by column, which is the row set chosen at
        ' ReloadRowSet.
        def.LoadFromWorkbook(book, layoutName)
        Dim master As New XLBI.RowSet
        master.LoadFromWorkbook(book, def.VerticalGroupByColumns(0).Name)
        Dim rows As New XLBI.RowSet
        Dim tree As New XLBI.Tree(Of KeyValuePair(Of XLBI.RowSetRowBase, Dictionary(Of String, String)))
        ' Rows are taken in the layout's saved order. First throws if an order item's ID is not in
        ' the master row set. Each row becomes a top-level tree node with no dictionary.
        For Each row In def.CustomGroupOrderItems.Select(Function(i) master.Rows.First(Function(m) m.ID = i.ID))
            rows.AddRow(row)
            tree.Nodes.Add(New XLBI.TreeNode(Of KeyValuePair(Of XLBI.RowSetRowBase, Dictionary(Of String, String)))(New KeyValuePair(Of XLBI.RowSetRowBase, Dictionary(Of String, String))(row, Nothing), Nothing, tree))
        Next
        SetField(renderer, "mobjWB", book)
        SetField(renderer, "mobjReportDef", def)
        SetField(renderer, "mobjCS", New XLBI.ColumnSet(book, ""))
        ' An empty parameter set is used here, so no window or process is needed.
        SetField(renderer, "mobjParamSet", New XLBI.ParameterSet)
        SetField(renderer, "mobjRST", rows)
        SetField(renderer, "mobjRowTree", tree)
        RunStepsAfterInitiliase(renderer)
    End Sub

    <Fact>
    Public Sub ANewLayoutIsSavedIntoTheWorkbookAndRenderedIntoASheet()
        Dim book = OpenGenieBook()
        Dim engine = NewProfitLayout()
        ' Only measure columns are data columns; AccNo and AccDesc are not listed.
        Assert.Equal({"Actual"}, engine.DataColumns.Select(Function(c) c.Name))
        Assert.Equal({"Sales", "Costs"}, engine.DataRows.Select(Function(r) r.DisplayName))
        ' the fiscal time parameter is not offered for grouping
        Assert.Equal({"Year"}, engine.GroupByFields.Select(Function(f) f.Item1))
        Assert.Equal({"Profit"}, New XLBI.ReportManager(book).GetReportNameList)

        ' opened again for editing, the layout is as it was saved
        Dim edit As New cReportLayoutMetro
        ' InitEngine with False reads back the layout saved by NewProfitLayout instead of starting
        ' a new one.
        edit.InitEngine("Profit", False)
        Assert.Equal({"AccNo", "AccDesc"}, edit.LeftColumns.Select(Function(c) c.Name))
        Assert.Equal({"Actual", "Double"}, edit.MeasureColumns.Select(Function(c) c.Name))
        Assert.Equal({"Double Actual"}, edit.CustomColumns.Select(Function(c) c.DisplayName))
        ' RowGroupingField1 holds the row set's name, not a column's.
        Assert.Equal({"Income", "AccNo", "4000"}, {edit.RowGroupingField1, edit.FilterField, edit.FilterValues.Single})
        Assert.Equal(engine.Rows.Select(Function(r) r.Name), edit.Rows.Select(Function(r) r.Name))

        ' Generating through the licence check fails, because the workbook's licence does not
        ' unlock.
        Assert.Throws(Of XLBI.GenieWorkbookNotLicensedException)(Sub() GenerateLayout("Profit"))
        RenderBehindLicenceCheck(book, "Profit")
        Dim sheet As Excel.Worksheet = book.Worksheets("Profit")
        ' below the layout's parameters (Year, Period): the column headings, the rows with the measure's function, the
        ' switched sign, the calculation column and the calc row
        Assert.Equal(",,Actual,Double Actual|4000,Sales,=BAL($A4),=IFERROR($C4*2, 0)|5000,Costs,=BAL($A5) * -1,=IFERROR($C5*2, 0)|,Profit,=IFERROR(C$4-C$5, 0),=IFERROR(D$4-D$5, 0)",
                     String.Join("|", Enumerable.Range(3, 4).Select(Function(r) String.Join(",", Enumerable.Range(1, 4).Select(Function(c) sheet.Cells(r, c).Formula)))))
    End Sub

    <Fact>
    Public Sub TogglingARowsSignAfterABlankRowSwitchesThatRowInTheDesigner()
        Dim book = OpenGenieBook()
        Dim rows As XLBI.RowSet = New XLBI.RowSetManager(book).GetNewRowSet("Spaced")
        ' The first row is a blank spacer with no account.
        rows.AddRow(New XLBI.RowSetDataRow(" ", "", XLBI.RowSetDataRow.DataLinkTypes.rule, ""))
        rows.AddRow(New XLBI.RowSetDataRow("Costs", "5000", XLBI.RowSetDataRow.DataLinkTypes.rule, ""))
        rows.SaveToWorkbook(book)
        Dim engine As New cReportLayoutMetro
        engine.InitEngine("Profit", True)
        engine.ReloadRowSet("Spaced", "Spaced")
        engine.ToggleGroupSetSign("Costs")
        ' Single shows the spacer is not counted as a data row, and the toggle reached the Costs
        ' row behind it.
        Assert.True(engine.DataRows.Single.SwitchSign)
    End Sub

    <Fact>
    Public Sub ACalculationThatDoesNotParseIsRefused()
        OpenGenieBook()
        Dim engine = NewProfitLayout()
        Dim strErrors As String = Nothing
        ' ParseCalculation returns False and fills strErrors. An unknown name is reported as
        ' InvalidOperand with the name wrapped in @.
        Assert.False(engine.ParseCalculation("Actual*Margin", strErrors))
        Assert.Contains("InvalidOperand (@Margin@)", strErrors)
        Assert.False(engine.ParseCalculation("(Actual+Double", strErrors))
        ' The number in brackets is the count of unclosed brackets, here one.
        Assert.Contains("MissingClosingBrackets (1)", strErrors)
        ' The custom column Double is accepted as an operand, just like the data column Actual.
        Assert.True(engine.ParseCalculation("(Actual+Double)/2", strErrors))
    End Sub

    <Fact>
    Public Sub ALayoutIsCopiedUnderANewNameAndATakenNameIsRefused()
        Dim book = OpenGenieBook()
        NewProfitLayout()
        ' as the copy dialog (WizardDialogCopyName) copies
        Dim manager As New XLBI.ReportManager(book)
        ' CopyReport returns the copy without storing it. SaveToWorkbook is what writes it into
        ' the book.
        manager.CopyReport("Profit", "Profit 2").SaveToWorkbook(book)
        Dim copy As New cReportLayoutMetro
        copy.InitEngine("Profit 2", False)
        Assert.Equal({"Actual", "Double"}, copy.MeasureColumns.Select(Function(c) c.Name))
        ' The name is given in lower case and still found, so report names are compared without
        ' regard to case.
        Assert.True(manager.DoesReportExist("profit 2"))
        ' "PROFIT" matches the existing "Profit" when case is ignored, so the copy throws.
        Assert.Throws(Of Exception)(Sub() manager.CopyReport("Profit 2", "PROFIT"))
        ' The names are sorted before comparing, because the list's order is not relied on.
        Assert.Equal({"Profit", "Profit 2"}, manager.GetReportNameList.OrderBy(Function(n) n))
    End Sub
End Class
