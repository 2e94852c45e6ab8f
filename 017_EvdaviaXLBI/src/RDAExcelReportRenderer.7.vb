' Writes Excel SUBTOTAL formulas into the group row of each vertical grouping level when detail
' rows are shown, and rewrites percentage calculated columns on those rows to use cells of the
' same row. Each level's row coordinates are walked, the inner coordinates beneath each one give
' the row span, and formulas are written in batched R1C1 form. A string helper flips minus signs
' in a formula to plus, except where the minus follows an operator or opening bracket.
Imports Microsoft.VisualBasic.FileIO.TextFieldParser
Imports Evdavia.XLBI.Constants
Imports Sage.BI.Client.Excel.Native.COMInteraction
Partial Public Class RDAExcelReportRenderer

    Private Sub RenderSubTotalRows()
        If mobjReportDef.VerticalGroupByColumns.Length = 0 Then Return
        If Me.ShowDetail = False Then Return
        Dim strSumFx As String = ""
        Dim intStartRow As Long
        Dim intEndRow As Long
        Dim objRGCfromRGC As List(Of RowGroupCoordinate) = Nothing
        Dim objRGC As List(Of RowGroupCoordinate)
        Dim objCurrentInnerRGC As RowGroupCoordinate
        ' Keeps the current ScreenUpdating state so the final line can restore it after all
        ' formulas are written.
        Dim blnEnableEvents As Boolean = mobjWB.Application.ScreenUpdating
        mobjWB.Application.ScreenUpdating = False

        With mobjReportDef
            Dim intCnt As Integer
            For intCnt = 0 To .VerticalGroupByColumns.Length - 1
                ' Coordinate lists are looked up from index 1, so level intCnt uses key intCnt +
                ' 1.
                objRGC = mobjRowGroupCoords(intCnt + 1)
                Dim intRow As Long
                For intRow = 0 To objRGC.Count - 1
                    objCurrentInnerRGC = objRGC(intRow)
                    ' Level 1 coordinates get no subtotal unless their TempTag is a RowSetRowBase.
                    If objCurrentInnerRGC.Level = 1 AndAlso (objCurrentInnerRGC.TempTag Is Nothing OrElse _
                        Not TypeOf objCurrentInnerRGC.TempTag Is RowSetRowBase) _
                        Then
                    Else
                        objRGCfromRGC = mobjRowGroupCoords.CoordInnerCoordinateList(objCurrentInnerRGC)
                        ' The span runs from the start of the first inner coordinate to the end of
                        ' the last.
                        intStartRow = objRGCfromRGC(0).StartRow
                        intEndRow = objRGCfromRGC(objRGCfromRGC.Count - 1).EndRow

                        ' A group with only one inner coordinate gets no subtotal.
                        If objRGCfromRGC.Count = 1 Then
                            'Do nothing
                        Else
                            If SubtotalsAtBottom = True Then
                                ' With inner rows 10 to 14, this gives "=SUBTOTAL(9,
                                ' R[-1]C[0]:R[-4]C[0])", summing the rows above the total row.
                                ' Function 9 sums while ignoring nested SUBTOTAL cells.
                                strSumFx = String.Format("=SUBTOTAL(9, R[{0}]C[0]:R[{1}]C[0])", -1, intStartRow - intEndRow)
                            Else
                                ' With inner rows 10 to 14, this gives R[+1]C[0]:R[+4]C[0],
                                ' summing the rows below the header row.
                                strSumFx = String.Format("=SUBTOTAL(9, R[{0}]C[0]:R[{1}]C[0])", "+1", "+" & (intEndRow - intStartRow))
                            End If
                            ' One relative formula fits every subtotalled column, so cell
                            ' addresses are grouped into range batches and each batch is assigned
                            ' in one call.
                            Dim objCellBatcher = New ExcelSafeRangeBatcher
                            For Each THS_COL In mobjRenderCols.ColumnList
                                If THS_COL.Subtotalled Then
                                    objCellBatcher.AddRange(modExcel.GetXLCol(THS_COL.ColumnNumber) & objCurrentInnerRGC.StartRow)
                                End If
                            Next
                            For Each strGoodRange In objCellBatcher.RangeBatchesList
                                mobjSheetTarget.Range(strGoodRange).FormulaR1C1 = strSumFx
                            Next
                            For Each col As RDARenderColumn In mobjRenderCols.ColumnList
                                If col.ColType = RDARenderColumn.Type.Calc Then
                                    ' Only calculated columns whose default format contains "%"
                                    ' are recalculated, because summing percentages would be
                                    ' meaningless.
                                    If CType(col.NativeColumnSetColumn, CalcColumn).CustomDefaultNumberFormat Like "*%*" Then
                                        Dim fxCalc As String = col.ValueCalc
                                        Dim nf As String = col.CustomNumberFormat
                                        ' The leading "=" is stripped before wrapping, so a
                                        ' division by zero shows 0.
                                        fxCalc = "IFERROR(" & If(Left(fxCalc, 1) = "=", Mid(fxCalc, 2), fxCalc) & ", 0)"
                                        For Each c2 As RDARenderColumn In mobjRenderCols.ColumnList
                                            If c2 Is col Then
                                            ElseIf c2.NativeColumnSetColumn Is Nothing Then
                                            ElseIf c2.GroupSuffix <> col.GroupSuffix Then
                                            Else
                                                ' A reference such as a column name plus the group
                                                ' suffix becomes "RC5" for column 5, a cell on the
                                                ' same row.
                                                fxCalc = fxCalc.Replace(c2.NativeColumnSetColumn.Name & col.GroupSuffix, "RC" & c2.ColumnNumber)
                                            End If
                                        Next
                                        fxCalc = "=" & fxCalc
                                        Dim xlCell As String = modExcel.GetXLCol(col.ColumnNumber) & objCurrentInnerRGC.StartRow
                                        mobjSheetTarget.Range(xlCell).FormulaR1C1 = fxCalc
                                    End If
                                End If
                            Next
                        End If
                    End If
                Next
            Next
        End With
        mobjWB.Application.ScreenUpdating = blnEnableEvents
    End Sub
    ''' <summary>
    ''' For "=A-B*-2", spaces go, "=" is kept aside, and the result is "=A+B*-2".
    ''' </summary>
    Private Function MINUSTOPLUS(ByVal fx As String) As String
        Dim strnewfx As String
        Dim strsign As String
        strnewfx = Replace(fx, " ", "")
        strsign = Mid(strnewfx, 1, 1)
        strnewfx = Mid(strnewfx, 2)
        'Capture the cases where a negative number after an operator
        strnewfx = Replace(strnewfx, "(-", "<OPENMINUS>")
        ' Placeholders protect negative literals so the blanket replacement below does not flip
        ' them.
        strnewfx = Replace(strnewfx, "+-", "<PLUSMINUS>")
        strnewfx = Replace(strnewfx, "/-", "<DIVMINUS>")
        strnewfx = Replace(strnewfx, "*-", "<MULTMINUS>")
        ' go ahead and flip all negative signs to positive signs
        strnewfx = Replace(strnewfx, "-", "+")
        'Change back any number after an operator
        strnewfx = Replace(strnewfx, "<OPENMINUS>", "(-")
        strnewfx = Replace(strnewfx, "<PLUSMINUS>", "+-")
        strnewfx = Replace(strnewfx, "<DIVMINUS>", "/-")
        strnewfx = Replace(strnewfx, "<MULTMINUS>", "*-")
        'Changes made in function initial character remains in same sign 
        strnewfx = strsign & strnewfx
        Return strnewfx
    End Function

End Class
