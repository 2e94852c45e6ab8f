Option Strict Off
Option Explicit On

Imports Evdavia.CommonUIandUtils
Imports Evdavia.Core
Imports Evdavia.Core.ReportingTrees
Imports Sage.BI.Data

Partial Public Class RDAExcelReportRenderer

#Region "Render Report Parameters"
#Region "Render Report Heading"

    Private Sub FancifyHeadings()
        Dim arrDefs As New List(Of Variable)
        Dim arrV As New List(Of Variable)
        Dim objRD As Object
        Dim objF As StyleInfo = New StyleInfo
        Dim intRowCur As Long
        Dim strHeading As String
        Dim blnLastRow As Boolean = False
        Dim col As long
        Dim objSRB As ExcelSafeRangeBatcher
        Dim strCurVal As String
        Dim blnScreenUpdating As Boolean
        Dim blnDisplayAlerts As Boolean
        Dim long1 As Long
        Dim long2 As Long
        Dim lngCount As Long

        objSRB = New ExcelSafeRangeBatcher()

        'Temporarily disable screen updating for the render of the headings for performance
        ' WARNING: If an exception of some type is thrown somwhere in this routine the screen will still be stuck on
        ' and an application restart will be required.
        blnScreenUpdating = mobjwb.Application.ScreenUpdating
        mobjwb.Application.ScreenUpdating = False
        blnDisplayAlerts = mobjWB.Application.DisplayAlerts
        mobjWB.Application.DisplayAlerts = False

        objF.Color = "#4D4F53"
        objF.Font = "name:Segoe UI;size:10"

        Dim objRV As ReportVariable
        ' Global variables are listed before common ones, and matching follows this order.
        For Each objRV In mobjCS.GlobalReportVariables
            Dim objV As New Variable
            objV.Name = objRV.Name
            objV.Calc = objRV.Calculation
            arrDefs.Add(objV)
            arrV.Add(objV)
        Next
        For Each objRV In mobjCS.CommonReportVariables
            Dim objV As New Variable
            objV.Name = objRV.Name
            objV.Calc = objRV.Calculation
            arrDefs.Add(objV)
            arrV.Add(objV)
        Next

        'Go Insert one row for the designer message
        intRowCur = HeadingRow
        Dim rng As Object
        Dim rngTar As Object
        Dim strRange As String
        rngTar = mobjSheetTarget
        strRange = HeadingRow & ":" & HeadingRow
        InsertMultipleRows(rngTar.Rows(strRange), 1)
        ' move anything depending on row positions
        mobjRowGroupCoords.ShiftCoords(1)
        ' The inserted row is cleared of formats so it does not inherit the styling of the heading
        ' row it was inserted at.
        rng = mobjSheetTarget.Rows(intRowCur)
        rng.ClearFormats()

        'Headings are filled starting with columns in the report
        For col = mobjRenderCols.FirstMeasureColumn.ColumnNumber To mobjRenderCols.LastMeasureColumn.ColumnNumber
            Dim objRC As ColumnBase
            objRC = mobjRenderCols.GetRenderColumnFromColumnNumber(col).NativeColumnSetColumn
            If TypeOf objRC Is StaticColumn Or TypeOf objRC Is CalcColumn Then
                Dim objV As Variable
                strHeading = objRC.DesignDisplayNameCalc
                For Each objV In arrDefs
                    ' If several variables occur in one heading, each match overwrites the same
                    ' two cells, so the last matching variable's value or formula remains. The
                    ' text has every matched token removed.
                    If InStr(objRC.DesignDisplayNameCalc, "{" & objV.Name & "}") > 0 Then
                        long1 = col
                        long2 = HeadingRow + 1
                        'Designer Heading Corrections. Check if objV is a constant Variable, if true place objV.Calc
                        'in mobjSheetTarget.Cells(mlngColHeadingRow, Long1) else use GetVariableExcelFormula
                        If objV.Name Like "@@CONST_*" Then
                            mobjSheetTarget.Cells(mlngColHeadingRow, long1).Value = objV.Calc
                        Else
                            mobjSheetTarget.Cells(mlngColHeadingRow, long1).Formula = "=" & VariableEvaluator.GetVariableExcelFormula("NOSOURCESHEET", objV, arrV)
                        End If
                        ' This removes every parenthesis and hyphen in the text, not just those
                        ' around the token. "Sales ({Year})" becomes "Sales ".
                        strHeading = Replace(strHeading, "{" & objV.Name & "}", "")
                        strHeading = Replace(strHeading, "(", "")
                        strHeading = Replace(strHeading, ")", "")
                        strHeading = Replace(strHeading, "-", "")
                        mobjSheetTarget.Cells(long2, long1).Value = strHeading
                        blnLastRow = True
                    End If
                Next
            End If
        Next
        'Find column range for group heading (horizontal values column header)
        strCurVal = ""
        long1 = 0
        long2 = 0
        For lngCount = mobjRenderCols.FirstMeasureColumn.ColumnNumber To mobjRenderCols.LastMeasureColumn.ColumnNumber
            ' A run of equal heading values closes only when the value changes. Columns 5, 6, 7, 8
            ' holding A, A, B, B give two ranges, 5 to 6 and 7 to 8. Runs whose value is empty are
            ' never batched.
            If Convert.ToString(mobjSheetTarget.Cells(mlngColHeadingRow, lngCount).Value) <> strCurVal Then
                If long1 > 0 AndAlso (long1 <= long2 And Not String.IsNullOrEmpty(strCurVal)) Then
                    ' A single-column run also becomes a range, so it is centered and styled like
                    ' wider runs.
                    objSRB.AddRange(GetXLCol(CInt(long1)) & mlngColHeadingRow & ":" & GetXLCol(CInt(long2)) & mlngColHeadingRow)
                End If
                strCurVal = CStr(mobjSheetTarget.Cells(mlngColHeadingRow, lngCount).Value)
                long1 = lngCount
                long2 = lngCount
            Else
                If long1 > 0 Then long2 = lngCount
            End If
        Next
        ' The loop only flushes a run when the value changes, so the last run is batched here,
        ' unless its first cell is empty.
        If long1 > 0 AndAlso long1 <= long2 Then
            If Not String.IsNullOrEmpty(mobjSheetTarget.Cells(mlngColHeadingRow, long1).Value) Then
                objSRB.AddRange(GetXLCol(CInt(long1)) & mlngColHeadingRow & ":" & GetXLCol(CInt(long2)) & mlngColHeadingRow)
            End If
        End If
        ' The row inserted above is kept only when some heading used a variable. Otherwise it is
        ' deleted and the coordinates are shifted back, leaving the net row count unchanged.
        If blnLastRow Then
            HeadingRow += 1
            DataStartRow += 1
            HorizontalGroupByColumnValuesRow += 1
        Else
            ' Delete the unused break row.
            rng = mobjSheetTarget.Rows(intRowCur)
            rng.Delete()
            ' modify anything depending on row positions
            mobjRowGroupCoords.ShiftCoords(-1)
        End If
        For Each strRange In objSRB.RangeBatchesList
            If strRange <> "" Then
                objRD = mobjSheetTarget.Range(strRange)
                objRD.HorizontalAlignment = -4108   'Center Alignment XLCenter
                '  Merge cells in inner-most level of column headers
                objRD.MergeCells = True
                RenderDisplayStyle(mobjWB, objRD, objF)
            End If
        Next

        ' Restore screen updating after the render of the headings for performance
        mobjWB.Application.DisplayAlerts = blnDisplayAlerts
        mobjWB.Application.ScreenUpdating = blnScreenUpdating
    End Sub

#End Region
#End Region

End Class
