Imports System.text
Imports Evdavia.XLBI.AlpideTempRangeUtils

Partial Public Class RDAExcelReportRenderer
    

#Region "Private Members"
    'this is the row set that represents collapsed rows query, so only what's needed to render.
    'this object contains the coordinates of the row groups on the sheet.
#End Region

#Region "Private Methods"

    Private Sub StyleGroupRows()
        'If there's no data, return!
        If mobjReportDef.VerticalGroupByColumns.Length = 0 Then Exit Sub

        Dim colorBlock01 As New StyleInfo
        Dim colorBlock1 As New StyleInfo

        colorBlock01.Color = "#4D4F53"
        colorBlock1.Color = "#4D4F53"
        If mobjReportDef.ShowDetailRows = True Then
            colorBlock01.Font = "name:Segoe UI;size:10;fontstyle:bold"
            colorBlock1.Font = "name:Segoe UI;size:10;fontstyle:bold"

        Else
            colorBlock01.Font = "name:Segoe UI;size:10"
            colorBlock1.Font = "name:Segoe UI;size:10"

        End If

        '#########################################################################
        'first loop through all group rows against column 1 and style these rows
        Dim lngReportCounter As Long = 1
        ' Coordinate levels are indexed from 1 up to the number of vertical group-by columns. Only
        ' the start row of each group gets the group style.
        For lngReportCounter = 1 To mobjReportDef.VerticalGroupByColumns.Length
            Dim objRowCoordinates As List(Of RowGroupCoordinate)
            objRowCoordinates = mobjRowGroupCoords(lngReportCounter)
            For Each objRowCoord As RowGroupCoordinate In objRowCoordinates
                RenderDisplayStyle(mobjWB, mobjSheetTarget.Rows(objRowCoord.StartRow), colorBlock01)
            Next
        Next

        ' count my totals..
        Dim intTotalRowCount As Integer = Me.DataStartRow
        ' The sheet row is DataStartRow plus the row's position in the row set. This relies on
        ' every row set row taking exactly one sheet row, in order.
        For Each objRow As RowSetRowBase In mobjRST.Rows
            If TypeOf objRow Is RowSetCalcRow Then
                RenderDisplayStyle(mobjWB, mobjSheetTarget.Rows(intTotalRowCount), colorBlock1)
            End If
            intTotalRowCount = intTotalRowCount + 1
        Next

        'Now second loop through the rest of the rows and apply the custom number formats.
        Dim intRowCount As Integer = Me.DataStartRow
        For Each objRow As RowSetRowBase In mobjRST.Rows
            If TypeOf objRow Is RowSetCalcRow Then
                'only render if there is a custom display
                If String.IsNullOrEmpty(CType(objRow, RowSetCalcRow).CustomDefaultNumberFormat) = False Then
                    Dim ObjRowStyle As New StyleInfo
                    ObjRowStyle.Format = CType(objRow, RowSetCalcRow).CustomDefaultNumberFormat

                    RenderDisplayStyle(mobjWB, mobjSheetTarget.Range(mobjSheetTarget.Cells(intRowCount, mobjRenderCols.FirstMeasureColumn.ColumnNumber), mobjSheetTarget.Cells(intRowCount, mobjRenderCols.LastMeasureColumn.ColumnNumber)), ObjRowStyle)
                End If
            End If

            ' A custom group order format is applied after the calc row default. On a row with
            ' both, the custom format wins.
            For Each rowCustom As ReportGroupOrderItem In mobjReportDef.CustomGroupOrderItems
                If rowCustom.ID = objRow.ID Then
                    'only render if there is a custom display
                    If String.IsNullOrEmpty(rowCustom.CustomNumberFormat) = False Then
                        Dim ObjRowStyle As New StyleInfo
                        ObjRowStyle.Format = rowCustom.CustomNumberFormat

                        RenderDisplayStyle(mobjWB, mobjSheetTarget.Range(mobjSheetTarget.Cells(intRowCount, mobjRenderCols.FirstMeasureColumn.ColumnNumber), mobjSheetTarget.Cells(intRowCount, mobjRenderCols.LastMeasureColumn.ColumnNumber)), ObjRowStyle)

                        'now #32795 formatting calculated columns.. 
                        For Each renderCol As RDARenderColumn In mobjRenderCols.ColumnList
                            ' Calc columns with a percent format are re-applied cell by cell. This
                            ' keeps them as percentages instead of taking the row's number format.
                            If TypeOf renderCol.NativeColumnSetColumn Is CalcColumn AndAlso String.IsNullOrEmpty(renderCol.CustomNumberFormat) = False AndAlso renderCol.CustomNumberFormat Like "*%*" Then
                                Dim objColStyle As New StyleInfo
                                objColStyle.Format = renderCol.CustomNumberFormat
                                RenderDisplayStyle(mobjWB, mobjSheetTarget.Cells(intRowCount, renderCol.ColumnNumber), objColStyle)
                            End If
                        Next
                    End If
                End If
            Next

            intRowCount = intRowCount + 1
        Next

    End Sub
    Private Sub StyleReport()
        Dim objFullStyle As New StyleInfo
        objFullStyle.Color = "#4D4F53"
        objFullStyle.Font = "name:Segoe UI;size:10"
        ' Only the sheet's used range gets the base font and colour.
        RenderDisplayStyle(mobjWB, mobjSheetTarget.UsedRange, objFullStyle)
    End Sub
    Private Sub StyleDataColumns()
        ' The current ScreenUpdating setting is saved and restored at the end rather than being
        ' set back to True.
        Dim blnScreenUpdating As Boolean = mobjWB.Application.ScreenUpdating
        mobjWB.Application.ScreenUpdating = False

        'set the data block :
        Dim objDataBlockStyle As New StyleInfo
        Dim strAdvancedFilter As String = ""
        Dim rangeToStyleBatcher = New ExcelSafeRangeBatcher

        'this is the portion where the default data column layout is rendered
        If String.IsNullOrEmpty(mobjReportDef.DefaultMeasureColsNumberFormat) Then
            ' Positives are padded to line up with negatives, negatives are red in parentheses,
            ' and zeros show as " - ".
            objDataBlockStyle.Format = "#,##0.00_);[Red](#,##0.00); "" - ""_);@_)"
        Else
            objDataBlockStyle.Format = mobjReportDef.DefaultMeasureColsNumberFormat
        End If

        'defualt to center
        objDataBlockStyle.HAlign = "center"

        'add the whole measure and calc columns to the range batches
        For Each objRenderCol As RDARenderColumn In mobjRenderCols.ColumnList
            If objRenderCol.ColType = RDARenderColumn.Type.Calc Or objRenderCol.ColType = RDARenderColumn.Type.Measure Then
                ' Whole measure and calc columns are added as "X:X" addresses. They are styled
                ' batch by batch from the batcher.
                rangeToStyleBatcher.AddRange(GetXLCol(objRenderCol.ColumnNumber) & ":" & GetXLCol(objRenderCol.ColumnNumber))
            End If
        Next
        For Each rangeStrBtch As String In rangeToStyleBatcher.RangeBatchesList
            RenderDisplayStyle(mobjWB, mobjSheetTarget.Range(rangeStrBtch), objDataBlockStyle)

        Next


        ' Column custom formats run after the default data block format, so they override it.
        For Each objRenderCol As RDARenderColumn In mobjRenderCols.ColumnList
            'render the custom number format of the column
            If String.IsNullOrEmpty(objRenderCol.CustomNumberFormat) = False Then
                Dim objColumnStyle As New StyleInfo
                objColumnStyle.Format = objRenderCol.CustomNumberFormat
                RenderDisplayStyle(mobjWB, mobjSheetTarget.Columns(objRenderCol.ColumnNumber), objColumnStyle)
            End If
        Next
        mobjWB.Application.ScreenUpdating = blnScreenUpdating
    End Sub
    Private Sub StyleDataBlocks()
        Dim strFont As String = ""
        Dim strAdvancedFilter As String = ""
        'Create local object to hold the style information of the data block
        Dim objDataBlockStyle As StyleInfo = mobjReportDef.GroupDataBlockStyle
        Dim rangeToStyleBatcher = New ExcelSafeRangeBatcher
        Dim blnScreenUpdating As Boolean = mobjWB.Application.ScreenUpdating
        mobjWB.Application.ScreenUpdating = False

        ' The background is forced to white for every data block, whatever the report's block
        ' style says.
        objDataBlockStyle.BackColor = "#FFFFFF"
        Dim blockSTRNGAND As List(Of String)
        ' Level count + 1 asks for the detail rows below the deepest group level. The token inside
        ' each returned address is later swapped for a column letter.
        blockSTRNGAND = mobjRowGroupCoords.GetLevelCoordinateColumnRangeAddressesBatchesWithCOLToken(mobjReportDef.VerticalGroupByColumns.Length + 1, strFont)


        'here we want to add all these rangebatches to the batcher
        For Each objRenderCol As RDARenderColumn In mobjRenderCols.ColumnList
            'this below doesn't include SUBT
            ''to make sure that all data ROWS are one color
            If objRenderCol.ColType = RDARenderColumn.Type.Measure Or objRenderCol.ColType = RDARenderColumn.Type.Calc Then 'NOT COLSUBT
                For Each block As String In blockSTRNGAND 'this is the "string and" of the ranges
                    strAdvancedFilter = Replace(block, strFont, GetXLCol(objRenderCol.ColumnNumber), 1, -1)
                    rangeToStyleBatcher.AddRange(strAdvancedFilter)
                Next
            End If
        Next

        'apply the style
        For Each rangeStrBtch As String In rangeToStyleBatcher.RangeBatchesList
            RenderDisplayStyle(mobjWB, mobjSheetTarget.Range(rangeStrBtch), objDataBlockStyle)

        Next

        mobjWB.Application.ScreenUpdating = blnScreenUpdating
    End Sub

    ''' <summary>
    ''' Builds a worksheet formula from the row calculation. Each operand that is a row ID on the
    ''' sheet becomes a cell reference. Each operand that is another calc row is expanded in place.
    ''' Any other non-numeric operand becomes 0. For example, "A/B" with A at row 12 and B at row 15
    ''' gives "&lt;COL&gt;12/&lt;COL&gt;15".
    ''' </summary>
    Private Function GetRowCalcWithCOLToken(calcRow As RowSetCalcRow, ByRef columnToken As String, R1C1Format As Boolean) As String
        'this replacement of row ID with coordinate in a calculation will hamper the user erasing the row from the data block.
        'regardless of the token or back up value.
        Dim iFields() As String
        Dim valueRowList As New List(Of RowSetRowBase)
        Dim strCalc As String = calcRow.Calculation
        'ONLY INTERESTED IN DATA ROWS AND CALC ROWS.. RECALC ROWS ARENT VISIBLE AND NECESSARY (GOOD EXAMPLE: Average for retrun on sales group company totals for average net income){84204}
        For Each iRowID As RowSetRowBase In mobjRST.Rows
            If TypeOf iRowID Is RowSetDataRow Then
                valueRowList.Add(iRowID)
            ElseIf TypeOf iRowID Is RowSetCalcRow Then
                valueRowList.Add(iRowID)
            End If
        Next

        columnToken = "<COL>"

        ' Operators are turned into one separator so that Split yields just the operands. The
        ' formula itself is rebuilt later from the untouched calculation.
        strCalc = Replace(strCalc, "+", "|")
        strCalc = Replace(strCalc, "/", "|")
        strCalc = Replace(strCalc, "-", "|")
        strCalc = Replace(strCalc, "*", "|")
        'the parenthesis are removed so that only the operands are left
        strCalc = Replace(strCalc, "(", "")
        strCalc = Replace(strCalc, ")", "")

        iFields = Split(strCalc, "|")

        Dim foundCoord As Boolean = False
        strCalc = calcRow.Calculation
        For Each strData As String In iFields
            strData = Trim(strData)
            foundCoord = False
            For Each coord As RowGroupCoordinate In mobjRowGroupCoords.CoordinateList
                Dim OPID As RowSetRowBase = CType(coord.TempTag, RowSetRowBase)
                If OPID IsNot Nothing Then
                    If OPID.ID = strData Then
                        foundCoord = True
                        Dim coordAddress = New ExpressionProcessor(strCalc)
                        ' C[0] points at the formula cell's own column, so one R1C1 formula serves
                        ' every measure column. The "<COL>" token is instead replaced by a column
                        ' letter per column.
                        strCalc = coordAddress.ReplaceOperandWithValue(strData, IIf(R1C1Format, "R" & coord.StartRow & "C[0]", "<COL>" & coord.StartRow))
                    End If
                End If
            Next
            If foundCoord = False And Not IsNumeric(strData) Then
                'for recursive adding of nested rows to the expression.
                Dim otherRowFound As Boolean = False
                Dim otherCalcRow As RowSetCalcRow = Nothing
                Dim ourExpressionProcessor = New ExpressionProcessor(strCalc)
                For Each nestedCalcRow As RowSetRowBase In mobjRST.Rows
                    If TypeOf nestedCalcRow Is RowSetCalcRow AndAlso nestedCalcRow.ID = strData Then
                        otherRowFound = True
                        otherCalcRow = CType(nestedCalcRow, RowSetCalcRow)
                        Exit For
                    End If
                Next

                If otherRowFound Then
                    ' A calc row that refers to another calc row takes that row's whole formula in
                    ' parentheses. This keeps operator precedence, e.g. "X*Y" with Y = "A+B"
                    ' becomes "X*(<COL>12+<COL>15)".
                    strCalc = ourExpressionProcessor.ReplaceOperandWithValue(strData, "(" & GetRowCalcWithCOLToken(otherCalcRow, columnToken, R1C1Format) & ")")
                Else
                    strCalc = ourExpressionProcessor.ReplaceOperandWithValue(strData, 0)
                End If

            End If
        Next

        '"HandleDivByZero" deals with calculations that divide by 0.
        'Note that the formula handles a case where the Div By 0 also results in a #NUM condition.
        'Where IFERROR is not available, the calculation is wrapped in IF(ISERROR(xxxx),0,xxxx) (xxxx = exact calculation
        'sent from the db), so perfectly good negative values are still displayed. IE. IF(ISERROR(-100/0),0, -100/0)
        If calcRow.HandleDivByZero = True Then
            If GetExcelVersion() >= 12 Then
                strCalc = "IFERROR(" & strCalc & ", 0)"
            Else
                ' Without IFERROR the calculation is written twice, once inside ISERROR and once
                ' as the result.
                strCalc = "IF(ISERROR(" & strCalc & "),0," & strCalc & ")"
            End If
        End If

        Return strCalc

    End Function
    Private Function GetColumnIndexOfColumn(column As ReportColumn) As Integer
        ' The report column's name is used as a range name on the target sheet.
        Return mobjSheetTarget.Range(column.Name).Column
    End Function
    Private Sub SetRowGroupCoordinates()
        ' The number of group levels equals the number of vertical group-by columns, which is the
        ' range StyleGroupRows indexes.
        mobjRowGroupCoords = New RowGroupCoordinates(mobjSheetTarget, DataStartRow, SubtotalsAtBottom, mobjReportDef.VerticalGroupByColumns.Length)
        mobjRowGroupCoords.RefreshCoordinates()
    End Sub
    Private Function GetNativeGroupSetGroup(rowCode As String) As RowSetRowBase
        For Each rnd As RowSetRowBase In mobjRST.Rows
            ' Returns the first row with a matching ID, or Nothing if none matches.
            If rnd.ID = rowCode Then Return rnd
        Next
        Return Nothing
    End Function

#End Region

End Class
