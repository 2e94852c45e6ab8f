' Renders a report into an Excel workbook. SetUpReportSheet appends the target sheet, gives it a
' unique name of at most 31 characters and sets the heading row and first data row.
' RenderSingleColumn then fills one column per call from mobjRST, writing one cell per row-set row
' from DataStartRow down, and sets the column width. RenderDetailBands groups the rows under each
' top-level node of mobjRowTree into an Excel outline. MapDataGroups pairs row-group coordinates
' with tree nodes by position. Other helpers read the locale's separators and switch recalculation
' off and on. Every method works on shared workbook, sheet, row set and tree fields, so the sheet
' must exist before any rendering step runs.
Option Strict Off
Option Explicit On

Imports ALXLBISDK.ReportingEngine
Imports ALXLBISDK.Properties

Partial Public Class RDAExcelReportRenderer

#Region "Methods"
    ''' <summary>
    ''' Spacer columns only get a width. A dimension column is filled only when its name matches one
    ''' of the three account column names in mobjCS; other dimension columns stay empty. Row i of
    ''' mobjRST goes to sheet row DataStartRow + i.
    ''' </summary>
    Private Sub RenderSingleColumn(columnToRender As RDARenderColumn)

        With columnToRender

            If .ColType <> RDARenderColumn.Type.Spacer Then

                If .ColType = RDARenderColumn.Type.Dimension Then

                    ' Only data rows linked to a rule show their DataLink as the account number.
                    ' Calc and text rows get an empty cell.
                    If columnToRender.ColumnName = mobjCS.AccountNumberColumnName Then
                        Dim intRow As Integer = DataStartRow

                        For Each rstRow In mobjRST.Rows
                            Dim strText As String = ""

                            If TypeOf rstRow Is RowSetDataRow Then
                                Dim rstDataRow = CType(rstRow, RowSetDataRow)
                                If rstDataRow.DataLinkType = RowSetDataRow.DataLinkTypes.rule Then
                                    ' The leading apostrophe makes Excel store the value as text,
                                    ' so it is not turned into a number or a date.
                                    strText = "'" & CType(rstRow, RowSetDataRow).DataLink
                                Else
                                    strText = "" ' do not populate account number as the datalink is not an account number
                                End If
                            ElseIf TypeOf rstRow Is RowSetCalcRow Then
                                strText = ""
                            ElseIf TypeOf rstRow Is RowSetTextRow Then
                                strText = ""
                            Else
                                ' Any row type other than data, calc or text rows stops the whole
                                ' render.
                                Throw New Exception("Unhandled row set row type")
                            End If

                            mobjSheetTarget.Cells(intRow, .ColumnNumber).Value = strText

                            intRow += 1

                        Next rstRow

                    ElseIf columnToRender.ColumnName = mobjCS.AccountDescColumnName Then
                        ' The description column takes Text from every row type, so every sheet
                        ' row gets a label.
                        Dim intRow As Integer = DataStartRow

                        For Each rstRow In mobjRST.Rows

                            Dim strText As String = ""

                            If TypeOf rstRow Is RowSetDataRow Then
                                strText = "'" & CType(rstRow, RowSetDataRow).Text
                            ElseIf TypeOf rstRow Is RowSetCalcRow Then
                                strText = "'" & CType(rstRow, RowSetCalcRow).Text
                            ElseIf TypeOf rstRow Is RowSetTextRow Then
                                strText = "'" & CType(rstRow, RowSetTextRow).Text
                            Else
                                Throw New Exception("Unhandled row set row type")
                            End If

                            mobjSheetTarget.Cells(intRow, .ColumnNumber).Value = strText

                            intRow += 1
                        Next rstRow

                    ElseIf columnToRender.ColumnName = mobjCS.AccountAttributeColumnName Then

                        Dim intRow As Integer = DataStartRow

                        For Each rstRow In mobjRST.Rows
                            Dim strText As String = ""

                            If TypeOf rstRow Is RowSetDataRow Then
                                Dim rstDataRow = CType(rstRow, RowSetDataRow)
                                ' The attribute column shows DataLink only for data rows linked to
                                ' an attribute.
                                If rstDataRow.DataLinkType = RowSetDataRow.DataLinkTypes.attribute Then
                                    strText = "'" & CType(rstRow, RowSetDataRow).DataLink
                                Else
                                    strText = ""
                                End If
                            ElseIf TypeOf rstRow Is RowSetCalcRow Then
                                strText = ""
                            ElseIf TypeOf rstRow Is RowSetTextRow Then
                                strText = ""
                            Else
                                Throw New Exception("Unhandled row set row type")
                            End If

                            mobjSheetTarget.Cells(intRow, .ColumnNumber).Value = strText

                            intRow += 1
                        Next rstRow

                    End If


                End If

                ' The value is written once in the first data row, then Excel AutoFill copies it
                ' down. AutoFill runs on Application.Selection, so the sheet and the cell must be
                ' selected first. For example, with 5 rows, start row 2 and column 3, the fill
                ' range is C2:C6.
                If .ColType = RDARenderColumn.Type.StaticValue Then

                    mobjSheetTarget.Select()
                    mobjSheetTarget.Cells(mlngDataStartRow, .ColumnNumber).Value = columnToRender.Value
                    mobjSheetTarget.Cells(mlngDataStartRow, .ColumnNumber).Select()

                    ' With one row, the single written cell already covers the data, so no fill is
                    ' needed.
                    If mobjRST.Rows.Length > 1 Then

                        mobjWB.Application.Selection.AutoFill(Destination:=mobjSheetTarget.Range(Evdavia.XLBI.modExcel.GetXLCol(.ColumnNumber) & mlngDataStartRow & ":" & Evdavia.XLBI.modExcel.GetXLCol(.ColumnNumber) & (mlngDataStartRow + mobjRST.Rows.Length - 1)), Type:=0)

                    End If

                End If

                ' A hidden column or a width of 0 is collapsed, and a positive width is used as
                ' given. A width of -1 becomes 12 only for columns at or right of the first
                ' measure column. A -1 column left of that, or any other negative width, keeps
                ' Excel's current width.
                If .Hidden Or .Width = 0 Then
                    mobjSheetTarget.Columns(.ColumnNumber).ColumnWidth = 0
                ElseIf .Width > 0 Then
                    mobjSheetTarget.Columns(.ColumnNumber).ColumnWidth = .Width
                ElseIf .Width = -1 And .ColumnNumber >= mobjRenderCols.FirstMeasureColumn.ColumnNumber Then
                    mobjSheetTarget.Columns(.ColumnNumber).ColumnWidth = 12
                End If

            Else
                ' A spacer column with width -1 defaults to 2.
                If .Width = -1 Then
                    mobjSheetTarget.Columns(.ColumnNumber).ColumnWidth = 2
                Else
                    mobjSheetTarget.Columns(.ColumnNumber).ColumnWidth = .Width
                End If

            End If

        End With

    End Sub
    Private Sub SetUpReportSheet()

        Dim strSheetName As String
        Dim intShortReportCharsAvailable As Short
        Dim intShortTreeNameCharsAvail As Short

        ' Excel sheet names cannot be longer than 31 characters.
        strSheetName = Microsoft.VisualBasic.Left(mobjReportDef.Name, 31)

        ' The name is built as report name, a dash, then the add-on. The report name gets 20
        ' characters and the add-on 10, and space one part doesn't use goes to the other, so the
        ' result is at most 31. Example: with a 25-character report name and the add-on "East",
        ' the tree allowance is 6 and the report allowance is 0. The sheet gets all 25 characters,
        ' then "-East", 30 in total.
        If Not String.IsNullOrEmpty(mstrCustomRuntimeHeaderAddOn) And Not mblnDontNameSheetsForReportingTrees Then

            ' 20 presented as the # of chars of the format name
            ' 10 presented as the max # of chars of the reporting tree name
            intShortReportCharsAvailable = (20 - Microsoft.VisualBasic.Len(mobjReportDef.Name))
            intShortTreeNameCharsAvail = (10 - Microsoft.VisualBasic.Len(mstrCustomRuntimeHeaderAddOn))

            If intShortReportCharsAvailable < 0 Then
                intShortReportCharsAvailable = 0
            End If

            If intShortTreeNameCharsAvail < 0 Then
                intShortTreeNameCharsAvail = 0
            End If

            strSheetName = Microsoft.VisualBasic.Left(mobjReportDef.Name, 20 + intShortTreeNameCharsAvail)
            strSheetName &= "-"
            strSheetName &= Microsoft.VisualBasic.Left(mstrCustomRuntimeHeaderAddOn, 10 + intShortReportCharsAvailable)

        End If

        ' The new sheet is placed after the current last sheet.
        mobjSheetTarget = mobjWB.Worksheets.Add(, mobjWB.Worksheets(mobjWB.Worksheets.Count))

        ' If the sheet does not exist, rename
        ' If the sheet exists, add a unique identifier 
        ' If the sheet name is greater than 31 then truncate the sheet name and add a chnging identifier
        If Evdavia.XLBI.modExcel.DoesSheetExist(mobjWB, strSheetName, False) = False Then
            mobjSheetTarget.Name = strSheetName
        Else
            Dim i As Integer
            Dim strName As String

            ' Suffixes (2) to (100) are tried in turn. If all are taken, the sheet keeps the name
            ' Excel gave it.
            For i = 2 To 100
                strName = strSheetName
                If Microsoft.VisualBasic.Len(strName & "(" & i & ")") > 31 Then
                    ' The expression reduces to 31 minus the length of the suffix, so the name
                    ' plus suffix is exactly 31. Example: a 31-character name with i = 2 keeps 28
                    ' characters, then adds "(2)".
                    strName = Microsoft.VisualBasic.Left(strName, 31 - ((Microsoft.VisualBasic.Len(strName & "(" & i & ")")) - 31) - (31 - (Microsoft.VisualBasic.Len(strSheetName))))
                    strName = strName & "(" & i & ")"
                Else
                    strName = strName & "(" & i & ")"
                End If
                If Evdavia.XLBI.modExcel.DoesSheetExist(mobjWB, strName, False) = False Then
                    mobjSheetTarget.Name = strName
                    Exit For
                End If
            Next
        End If

        ' The other methods write data from DataStartRow, and row 1 is left for headings.
        Me.HeadingRow = 1
        Me.DataStartRow = 2

    End Sub
    Private Sub DetermineLanguageSpecifics()
        Dim strDecimalPoint As String
        Dim strSeperator As String

        ' Determine the environment's region decimal and seperator for number separation and the decimal point
        ' Set the decimal point and seperator
        strSeperator = mobjWB.Application.International(5)
        LanguageSpecifics.SetRangeSeparator(strSeperator)

        strDecimalPoint = mobjWB.Application.International(3)
        LanguageSpecifics.SetDecimalPoint(strDecimalPoint)

    End Sub
    Private Sub SetUpRenderColumns()

        mobjRenderCols = New RDARenderColumns(mobjWB, mobjReportDef, mobjCS)

    End Sub
    ''' <summary>
    ''' Suspends recalculation while cells are written. SwitchOnAutoCalculation turns it back on.
    ''' </summary>
    Private Sub SwitchOffAutoCalculation()

        ' xlCalculationManual
        mobjWB.Application.Calculation = -4135

    End Sub
    Private Sub SwitchOnAutoCalculation()

        mobjWB.Application.Calculation = XLBI.modExcel.xlAutomatic

    End Sub
    ''' <summary>
    ''' The row of a node is DataStartRow plus its index in the flattened list coll. Only direct
    ''' children of top-level nodes are grouped.
    ''' </summary>
    Private Sub RenderDetailBands()

        Dim newOutLine As Object
        Dim coll As System.Collections.Generic.List(Of TreeNode(Of KeyValuePair(Of RowSetRowBase, Dictionary(Of String, String))))
        Dim thisNode As TreeNode(Of KeyValuePair(Of RowSetRowBase, Dictionary(Of String, String)))

        Dim startRow As Integer
        Dim endRow As Integer


        newOutLine = mobjSheetTarget.Outline

        newOutLine.AutomaticStyles = False

        If Not Me.SubtotalsAtBottom Then
            ' xlSummaryAbove
            newOutLine.SummaryRow = 0
        Else
            ' xlSummaryBelow
            newOutLine.SummaryRow = 1
        End If

        ' xlRight
        newOutLine.SummaryColumn = -4152

        ' Releases the reference to the COM outline object.
        newOutLine = Nothing

        coll = mobjRowTree.NodesToList

        For Each thisNode In mobjRowTree.Nodes

            ' Nodes without children get no group.
            If Not thisNode.Nodes Is Nothing Then

                If thisNode.Nodes.Count > 0 Then

                    If Not Me.SubtotalsAtBottom Then
                        ' With summaries above, the group runs from the row of the first child to
                        ' the row of the last child.
                        startRow = Me.DataStartRow + coll.IndexOf(thisNode.Nodes(0))
                        endRow = Me.DataStartRow + coll.IndexOf(thisNode.Nodes(thisNode.Nodes.Count - 1))

                    Else
                        ' With summaries below, the group has Count rows counted back from the
                        ' first child's index. Example: DataStartRow 2, first child at index 4, 3
                        ' children: endRow = 2 + 4 + 3 - 2 = 7 and startRow = 5.
                        endRow = Me.DataStartRow + coll.IndexOf(thisNode.Nodes(0)) + thisNode.Nodes.Count - 2
                        startRow = endRow - thisNode.Nodes.Count + 1

                    End If

                    ' Groups whole rows, for example "5:7", at the next outline level.
                    mobjSheetTarget.Range(startRow & ":" & endRow).Group()

                End If

            End If

        Next

    End Sub
    ''' <summary>
    ''' Each coordinate in the first list of mobjRowGroupCoords is paired with the top-level node at
    ''' the same position. TempTag is cleared first, so coordinates without a node, or whose node is
    ''' not a data row, are left as Nothing.
    ''' </summary>
    Private Sub MapDataGroups()

        Dim colCoords As List(Of RowGroupCoordinate)
        Dim thisCoord As RowGroupCoordinate

        Dim intNodeCounter As Integer
        Dim rstRowBase As RowSetRowBase

        If mobjRowTree Is Nothing Then Exit Sub
        If mobjRowGroupCoords Is Nothing Then Exit Sub

        colCoords = mobjRowGroupCoords.Item(1)

        For intNodeCounter = 0 To colCoords.Count - 1

            thisCoord = colCoords.Item(intNodeCounter)

            thisCoord.TempTag = Nothing

            If intNodeCounter < mobjRowTree.Nodes.Count Then
                With mobjRowTree.Nodes(intNodeCounter)
                    Dim kvp As KeyValuePair(Of RowSetRowBase, Dictionary(Of String, String)) = .Value

                    rstRowBase = kvp.Key

                    If TypeOf rstRowBase Is RowSetDataRow Then
                        thisCoord.TempTag = mobjRowTree.Nodes(intNodeCounter).Value.Key
                    End If
                End With
            End If

        Next

    End Sub
#End Region

#Region "Delegates"
    ''' <summary>
    ''' Callers receive progress as a percentage through one handler and as text through the other.
    ''' ReportStep takes no arguments and can hold any private rendering step.
    ''' </summary>
    Public Delegate Sub ProgressEventHandler(ByVal percent As Double)
    Public Delegate Sub ProgressDescriptionEventHandler(ByVal Description As String)
    Private Delegate Sub ReportStep()
#End Region

End Class
