Imports System.IO
Imports System.Reflection
Imports System.Xml.Serialization
Imports Evdavia.XLBI
Imports Xunit
Imports Excel = Microsoft.Office.Interop.Excel

Public Class RendererTests
    Private Const COLUMN_SET As String =
        "<ColumnSet accountnumbercolumnname=""AccNo"" accountdesccolumnname=""AccDesc"" accountattributecolumnname=""Region"">" &
        "<datacolumns><column name=""AccNo"" /><column name=""AccDesc"" /><column name=""Region"" />" &
        "<column name=""Actual"" dwtype=""measure"" dwfunction=""=BAL(@@DIMENSION::AccNo@@)"" />" &
        "<column name=""Budget"" dwtype=""measure"" dwfunction=""=BUD(@@DIMENSION::Region@@,@@PARAM::Year@@)"" /></datacolumns>" &
        "<calccolumns><column name=""Double"" calculation=""Actual*2"" /><column name=""Var"" calculation=""Budget-Actual"" isvariance=""true"" />" &
        "<column name=""VarPct"" calculation=""Var/Budget"" customdefaultnumberformat=""0%"" /></calccolumns>" &
        "<globalreportvariables><variable name=""Year"" calculation=""YEAR(TODAY())"" /></globalreportvariables></ColumnSet>"

    ''' <summary>A workbook file (saved and opened again) with the row set Income, the column set and the report Profit.</summary>
    Private Shared Function NewBook(report As ReportDefinition, Optional columnSet As String = COLUMN_SET, Optional profit As String = "@S@-@C@") As Excel.Workbook
        ' Row set Income in this order: Sales (4000), Costs (5000, sign switched), an empty text
        ' row and the calc row Profit. When data starts at row 3 they fill rows 3 to 6.
        Dim book = New Excel.Application().Workbooks.Add()
        Dim rs As RowSet = New RowSetManager(book).GetNewRowSet("Income")
        rs.AddRow(New RowSetDataRow("Sales", "4000", RowSetDataRow.DataLinkTypes.rule, "") With {.RowCode = "S"})
        rs.AddRow(New RowSetDataRow("Costs", "5000", RowSetDataRow.DataLinkTypes.rule, "") With {.RowCode = "C", .SwitchSign = True})
        rs.AddRow(New RowSetTextRow(""))
        rs.AddRow(New RowSetCalcRow("Profit", profit) With {.RowCode = "P"})
        rs.SaveToWorkbook(book)
        book.CustomXMLParts.Add(columnSet)
        ' The ID takes the BASE_ID|name form, and every report here groups vertically by Income.
        report.ID = ReportDefinition.BASE_ID & "|" & report.Name
        report.VerticalGroupByColumns = {New ReportColumn With {.Name = "Income"}}
        Using w As New StringWriter
            ' XmlSerializer turns the definition into XML, which is stored as a custom XML part of
            ' its own.
            Call New XmlSerializer(GetType(ReportDefinition)).Serialize(w, report)
            book.CustomXMLParts.Add(w.ToString)
        End Using
        Dim strFile As String = Path.Combine(Path.GetTempPath(), "report-" & Guid.NewGuid.ToString & ".xlsx")
        ' Saving and reopening makes the renderer read the row set, column set and layout from the
        ' file. The Finally block deletes the temp file once Open has returned.
        book.SaveAs(strFile)
        book.Close()
        Try
            Return New Excel.Application().Workbooks.Open(strFile)
        Finally
            File.Delete(strFile)
        End Try
    End Function

    Private Shared Function ProfitReport() As ReportDefinition
        ' The heading's {Year} is filled from the Year variable's calculation, and Double is a
        ' calc column on Actual.
        Return New ReportDefinition With {.Name = "Profit", .ReportHeading = "Profit {Year}",
            .LeftColumns = {New ReportColumn With {.Name = "AccNo"}, New ReportColumn With {.Name = "AccDesc"}},
            .MeasureColumns = {New ReportColumn With {.Name = "Actual"}, New ReportColumn With {.Name = "Double"}}}
    End Function

    ''' <summary>
    ''' The render steps of RenderReport after its licence check and Initiliase (whose parameter set
    ''' needs the RDA add-in's pipe): the state Initiliase leaves for a report without detail rows is
    ''' set here, rows in the row set's order.
    ''' </summary>
    Private Shared Function RenderBehindLicenceCheck(book As Excel.Workbook, reportName As String, Optional detailAccounts As Dictionary(Of String, String()) = Nothing, Optional pageFieldValues As List(Of String) = Nothing) As RDAExcelReportRenderer
        Dim renderer As New RDAExcelReportRenderer
        ' The page field values are given to the renderer before any step runs.
        If pageFieldValues IsNot Nothing Then renderer.SetPageFieldValues(pageFieldValues)
        Dim def As New ReportDefinition
        def.LoadFromWorkbook(book, reportName)
        ' rows is the flat list in sheet order. tree holds each row set row as a top node with its
        ' detail rows beneath it.
        Dim rows As New RowSet
        Dim tree As New Tree(Of KeyValuePair(Of RowSetRowBase, Dictionary(Of String, String)))
        Dim master As New RowSet
        master.LoadFromWorkbook(book, def.VerticalGroupByColumns(0).Name)
        For Each row In master.Rows
            ' Without subtotals at the bottom a row goes in before its detail rows; with them it
            ' goes in after, on the later line.
            If Not def.SubtotalsAtBottom Then rows.AddRow(row)
            def.AddCustomGroupOrderItem(New ReportGroupOrderItem With {.ID = row.ID, .Name = row.ID})
            ' A top node carries its row with no values dictionary and no parent.
            Dim node As New TreeNode(Of KeyValuePair(Of RowSetRowBase, Dictionary(Of String, String)))(New KeyValuePair(Of RowSetRowBase, Dictionary(Of String, String))(row, Nothing), Nothing, tree)
            tree.Nodes.Add(node)
            ' the detail rows that the RDA add-in gives for a data row's link (its accounts)
            If detailAccounts IsNot Nothing AndAlso row.RowCode IsNot Nothing AndAlso detailAccounts.ContainsKey(row.RowCode) Then
                For Each strAccount In detailAccounts(row.RowCode)
                    ' Each detail account becomes a rule row named after the account and linked to
                    ' it. It also becomes a child node with an empty values dictionary and an
                    ' entry in the flat list.
                    Dim detail As New RowSetDataRow("Account " & strAccount, strAccount, RowSetDataRow.DataLinkTypes.rule, "")
                    node.Nodes.Add(New TreeNode(Of KeyValuePair(Of RowSetRowBase, Dictionary(Of String, String)))(New KeyValuePair(Of RowSetRowBase, Dictionary(Of String, String))(detail, New Dictionary(Of String, String)), node, tree))
                    rows.AddRow(detail)
                Next
            End If
            If def.SubtotalsAtBottom Then rows.AddRow(row)
        Next
        ' SubtotalsAtBottom and ShowDetail are private properties of the renderer, set here from
        ' the definition.
        GetType(RDAExcelReportRenderer).GetProperty("SubtotalsAtBottom", BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(renderer, def.SubtotalsAtBottom)
        GetType(RDAExcelReportRenderer).GetProperty("ShowDetail", BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(renderer, def.ShowDetailRows)
        SetField(renderer, "mobjWB", book)
        SetField(renderer, "mobjReportDef", def)
        SetField(renderer, "mobjCS", New ColumnSet(book, ""))
        ' GetUninitializedObject creates the ParameterSet without running any constructor, so all
        ' of its fields hold default values.
        SetField(renderer, "mobjParamSet", Runtime.Serialization.FormatterServices.GetUninitializedObject(GetType(ParameterSet)))
        SetField(renderer, "mobjRST", rows)
        SetField(renderer, "mobjRowTree", tree)
        RunStepsAfterInitiliase(renderer)
        Return renderer
    End Function

    <Fact>
    Public Sub RenderReportRefusesAnUnlicensedWorkbookAndLeavesItAsItWas()
        Dim book = NewBook(ProfitReport())
        Dim renderer As New RDAExcelReportRenderer
        ' The workbook has no licence names, so RenderReport fails the check and adds no sheet.
        Assert.Throws(Of GenieWorkbookNotLicensedException)(Sub() renderer.RenderReport(book, "Profit", False))
        Assert.Equal(1, book.Worksheets.Count)
        ' After the refusal, Excel is interactive again and screen updating is back on.
        Assert.True(book.Application.Interactive AndAlso book.Application.ScreenUpdating)
        Assert.Contains("ERROR", renderer.RunInfo)
    End Sub

    <Fact>
    Public Sub RenderReportRefusesWhileACellIsBeingEdited()
        Dim book = NewBook(ProfitReport())
        ' With Excel in cell edit mode, rendering is refused before anything else happens.
        book.Application.CellEditMode = True
        Dim ex = Assert.Throws(Of Exception)(Sub() Call New RDAExcelReportRenderer().RenderReport(book, "Profit", False))
        Assert.StartsWith("A cell is currently being edited", ex.Message)
    End Sub

    <Fact>
    Public Sub ReportIsRenderedIntoANewSheetWithItsRowsColumnsAndFormulas()
        Dim book = NewBook(ProfitReport())
        Dim ran As Boolean = False
        ' A macro named Genie1 is registered, and the test expects the render steps to run it.
        book.Application.Macros("Genie1") = New Action(Sub() ran = True)
        RenderBehindLicenceCheck(book, "Profit")
        ' The report goes into a new sheet after the first one, named after the report.
        Dim sheet As Excel.Worksheet = book.Worksheets(2)
        Assert.Equal("Profit", sheet.Name)
        ' row 1: the heading with its variable, row 2 the column headings, data from row 3
        Assert.Equal("=CONCATENATE(""Profit "",YEAR(TODAY()))", sheet.Range("A1").Formula)
        Assert.Equal({"Actual", "Double"}, {sheet.Range("C2").Value, sheet.Range("D2").Value})
        ' the measure's function finds the account number in its row (RC1); the calc column refers to the measure
        Assert.Equal({"4000", "Sales", "=BAL($A3)", "=IFERROR($C3*2, 0)"}, {sheet.Range("A3").Value, sheet.Range("B3").Value, sheet.Range("C3").Formula, sheet.Range("D3").Formula})
        ' a switched sign row negates its measure; the calc column does not switch again
        Assert.Equal({"=BAL($A4) * -1", "=IFERROR($C4*2, 0)"}, {sheet.Range("C4").Formula, sheet.Range("D4").Formula})
        ' The empty text row shows an empty description and 0 in the measure column.
        Assert.Equal({"", 0.0}, {sheet.Range("B5").Value, sheet.Range("C5").Value})
        ' the calc row refers to the rows of its row codes (R3C), in every measure column
        Assert.Equal({"Profit", "=IFERROR(C$3-C$4, 0)", "=IFERROR(D$3-D$4, 0)"}, {sheet.Range("B6").Value, sheet.Range("C6").Formula, sheet.Range("D6").Formula})
        ' After the steps, panes are frozen, gridlines are off and calculation is automatic again.
        Assert.True(book.Window.FreezePanes)
        Assert.False(book.Window.DisplayGridlines)
        Assert.Equal(Excel.XlCalculation.xlCalculationAutomatic, book.Application.Calculation)
        Assert.True(ran)
    End Sub

    <Fact>
    Public Sub ReportSheetNamesAreMadeUniqueWithinExcelsLimit()
        Dim report = ProfitReport()
        report.Name = "A report name that is far too long"
        report.ReportHeading = Nothing
        Dim book = NewBook(report)
        ' Rendering twice shows how names are shortened. Excel allows 31 characters in a sheet
        ' name, so the first is cut to 31 and the second to 28 plus (2).
        RenderBehindLicenceCheck(book, report.Name)
        RenderBehindLicenceCheck(book, report.Name)
        Assert.Equal({"A report name that is far too l", "A report name that is far to(2)"}, {book.Worksheets(2).Name, book.Worksheets(3).Name})
    End Sub

    <Fact>
    Public Sub HorizontalGroupsRepeatTheMeasuresWithTheColumnsTheirFormulasNeed()
        Dim report As New ReportDefinition With {.Name = "Budget",
            .LeftColumns = {New ReportColumn With {.Name = "AccNo"}, New ReportColumn With {.Name = "AccDesc"}},
            .MeasureColumns = {New ReportColumn With {.Name = "Budget"}, New ReportColumn With {.Name = "Var"}},
            .HorizontalGroupByColumn = New ReportColumn With {.Name = "Year"},
            .HorizontalGroupByValues = {"2025", "2026"}, .HorizontalGroupByDisplayValues = {"FY25", "FY26"}}
        Dim book = NewBook(report)
        RenderBehindLicenceCheck(book, "Budget")
        Dim sheet As Excel.Worksheet = book.Worksheets(2)
        ' hidden: Region (Budget's function names it) before the left columns, Actual (Var uses it) before each group
        Assert.Equal({0.0, 0.0, 0.0}, {sheet.Columns(1).ColumnWidth, sheet.Columns(4).ColumnWidth, sheet.Columns(7).ColumnWidth})
        ' rows 1 and 2: each group's value and display value over its columns; headings in row 3
        Assert.Equal({"2025", "FY25", "2026", "FY26"}, {sheet.Range("D1").Value, sheet.Range("D2").Value, sheet.Range("G1").Value, sheet.Range("G2").Value})
        Assert.Equal({"Budget", "Var", "Budget"}, {sheet.Range("E3").Value, sheet.Range("F3").Value, sheet.Range("H3").Value})
        ' the group's value stands in for the Year parameter; a variance turns sign where the row's sign is not switched
        Assert.Equal({"=BUD($A4,D$1)", "=BUD($A4,G$1)"}, {sheet.Range("E4").Formula, sheet.Range("H4").Formula})
        ' F4 and I4 are Sales, whose sign is not switched; F5 is Costs, whose sign is. Each
        ' group's Var refers to its own Actual and Budget, D and E or G and H.
        Assert.Equal({"=IFERROR(($E4-$D4) * -1, 0)", "=IFERROR($E5-$D5, 0)", "=IFERROR(($H4-$G4) * -1, 0)"}, {sheet.Range("F4").Formula, sheet.Range("F5").Formula, sheet.Range("I4").Formula})
        ' the calc row: its variance cells add the rows (minus turned to plus)
        Assert.Equal({"=IFERROR(E$4-E$5, 0)", "=IFERROR(F$4+F$5,0)"}, {sheet.Range("E7").Formula, sheet.Range("F7").Formula})
    End Sub

    <Fact>
    Public Sub ACalcRowWhoseCalculationStartsWithEqualsIsWrappedInIFERRORWithoutIt()
        ' Profit's calculation is given with a leading =, and the result is the same formula as
        ' without it.
        Dim book = NewBook(ProfitReport(), profit:="=@S@-@C@")
        RenderBehindLicenceCheck(book, "Profit")
        Assert.Equal("=IFERROR(C$3-C$4, 0)", book.Worksheets(2).Range("C6").Formula)
    End Sub

    <Fact>
    Public Sub EachGroupsRatioCellInACalcRowRefersToItsOwnGroup()
        Dim report As New ReportDefinition With {.Name = "Budget",
            .LeftColumns = {New ReportColumn With {.Name = "AccNo"}},
            .MeasureColumns = {New ReportColumn With {.Name = "Budget"}, New ReportColumn With {.Name = "VarPct"}},
            .HorizontalGroupByColumn = New ReportColumn With {.Name = "Year"},
            .HorizontalGroupByValues = {"2025", "2026"}, .HorizontalGroupByDisplayValues = {"FY25", "FY26"}}
        ' There is no AccDesc here: A is Region (hidden), B AccNo, then per group a hidden Actual,
        ' Budget and VarPct, at C to E and F to H. VarPct is Var/Budget, with Var expanded to
        ' Budget-Actual.
        Dim book = NewBook(report)
        RenderBehindLicenceCheck(book, "Budget")
        Dim sheet As Excel.Worksheet = book.Worksheets(2)
        ' the calc row's VarPct cells (E, H): each refers to its own group's Actual and Budget
        Assert.Equal({"=IFERROR(($D7-$C7)/$D7, 0)", "=IFERROR(($G7-$F7)/$G7, 0)"}, {sheet.Range("E7").Formula, sheet.Range("H7").Formula})
    End Sub

    <Theory>
    <InlineData(False, 2, "=SUBTOTAL(9, C3:C4)")>
    <InlineData(True, 4, "=SUBTOTAL(9, C3:C2)")>
    Public Sub DetailRowsAreGroupedUnderTheirRowWhichSumsThem(subtotalsAtBottom As Boolean, salesRow As Integer, subtotal As String)
        Dim report = ProfitReport()
        report.ReportHeading = Nothing
        report.ShowDetailRows = True
        report.SubtotalsAtBottom = subtotalsAtBottom
        Dim book = NewBook(report)
        ' Only Sales, row code S, gets the detail accounts 4010 and 4020.
        RenderBehindLicenceCheck(book, "Profit", New Dictionary(Of String, String()) From {{"S", {"4010", "4020"}}})
        Dim sheet As Excel.Worksheet = book.Worksheets(2)
        ' Without subtotals at the bottom, Sales is row 2 with its details on rows 3 and 4. With
        ' them, the details take rows 2 and 3 and Sales takes row 4. Costs is row 5 either way.
        Dim firstDetail As Integer = If(subtotalsAtBottom, 2, 3)
        Assert.Equal({"Sales", "4010", "4020"}, {sheet.Range("B" & salesRow).Value, sheet.Range("A" & firstDetail).Value, sheet.Range("A" & firstDetail + 1).Value})
        ' The outline puts Sales at level 1 and its detail rows at level 2, so they fold under it.
        Assert.Equal({1, 2, 2}, {sheet.Rows(salesRow).OutlineLevel, sheet.Rows(firstDetail).OutlineLevel, sheet.Rows(firstDetail + 1).OutlineLevel})
        ' A detail row applies the measure's function to its own account cell.
        Assert.Equal({subtotal, "=BAL($A" & firstDetail & ")"}, {sheet.Range("C" & salesRow).Formula, sheet.Range("C" & firstDetail).Formula})
        ' Costs has no detail rows: its own function stays
        Assert.Equal("=BAL($A5) * -1", sheet.Range("C5").Formula)
    End Sub

    <Fact>
    Public Sub APageFieldGoesAboveTheHeadingsAsAPivotTableFilter()
        Dim report = ProfitReport()
        report.ReportHeading = Nothing
        ' Company is a page field outside the column set's columns, and its values come from the
        ' renderer.
        report.PageField = New ReportColumn With {.Name = "Company"}
        Dim book = NewBook(report)
        RenderBehindLicenceCheck(book, "Profit", pageFieldValues:=New List(Of String) From {"North", "South"})
        Dim sheet As Excel.Worksheet = book.Worksheets(2)
        ' row 1: the filter (moved up from the pivot table below the report), rows 2 to 4 its hidden source; headings in row 5
        Assert.Equal({"Company", "(All)", "Actual", "Sales"}, {sheet.Range("A1").Value, sheet.Range("B1").Value, sheet.Range("C5").Value, sheet.Range("B6").Value})
        Assert.Equal({"Company", "North", "South"}, {sheet.Range("B2").Value, sheet.Range("B3").Value, sheet.Range("B4").Value})
        ' Rows 1 and 5 keep a height of 15, while rows 2 to 4 are hidden by a height of 0.
        Assert.Equal({15.0, 0.0, 0.0, 0.0, 15.0}, Enumerable.Range(1, 5).Select(Function(r) CDbl(sheet.Rows(r).RowHeight)).ToArray)
        ' Nine rows are used: the filter, three source rows, the headings, then Sales, Costs, the
        ' text row and Profit on rows 6 to 9.
        Assert.Equal(9, CInt(sheet.UsedRange.Rows.Count))
        Assert.StartsWith("You are unable to use", sheet.Range("B1").Comment.Text())
        ' the pivot table's word for all items is kept for the workbook
        Assert.Equal("=""(All)""", book.Names("XLGENIE_GLOBAL_PIVOT_ALLWORD").RefersTo)
        ' eight values push the report down past where the pivot table would have gone before the insert
        RenderBehindLicenceCheck(book, "Profit", pageFieldValues:=Enumerable.Range(1, 8).Select(Function(i) "Co" & i).ToList)
        ' The second render goes to sheet 3. The source fills rows 2 to 10 (heading and eight
        ' values), the headings take row 11, and rows 12 to 15 hold the row set with Profit on 15.
        sheet = book.Worksheets(3)
        Assert.Equal({"Company", "Company", "Co8", "Actual", "Profit"}, {sheet.Range("A1").Value, sheet.Range("B2").Value, sheet.Range("B10").Value, sheet.Range("C11").Value, sheet.Range("B15").Value})
        Assert.Equal(15, CInt(sheet.UsedRange.Rows.Count))
    End Sub

    <Fact>
    Public Sub AColumnsValuesGoInHiddenRowsAboveTheHeadingsWhereItsFunctionFindsThem()
        Dim report = ProfitReport()
        report.ReportHeading = Nothing
        ' Actual gets the column values Seg:04 and Year:2026, and its function asks for
        ' @@COLUMNVALUE::Year@@.
        Dim book = NewBook(report, COLUMN_SET.Replace("dwfunction=""=BAL(@@DIMENSION::AccNo@@)""", "columnvalues=""Seg:04,Year:2026"" dwfunction=""=BAL(@@DIMENSION::AccNo@@,@@COLUMNVALUE::Year@@)"""))
        RenderBehindLicenceCheck(book, "Profit")
        Dim sheet As Excel.Worksheet = book.Worksheets(2)
        ' Each column value takes a row above the headings in the order given, Seg in row 1 and
        ' Year in row 2, which moves the headings to row 3.
        Assert.Equal({"04", "2026", "Actual"}, {sheet.Range("C1").Value, sheet.Range("C2").Value, sheet.Range("C3").Value})
        Assert.Equal({0.0, 0.0, 15.0}, {sheet.Rows(1).RowHeight, sheet.Rows(2).RowHeight, sheet.Rows(3).RowHeight})
        ' The token becomes a reference to Year's row in the column's own letter with the row
        ' fixed, C$2. $A4 is the account number, since no hidden column comes first here.
        Assert.Equal("=BAL($A4,C$2)", sheet.Range("C4").Formula)
    End Sub
End Class
