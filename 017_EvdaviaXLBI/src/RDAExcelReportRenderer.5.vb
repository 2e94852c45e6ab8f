' Adds an Excel page-field filter to the rendered report sheet. It writes the page field's name
' and values into new rows, builds a one-field pivot table from them far below the used area, and
' makes that field a page field. It then moves the pivot's filter row up into the reserved page
' field row and attaches an explanatory comment beside it. The tracked row positions (HeadingRow,
' DataStartRow, and in the pre-12 path also ColumnValuesStartRow and
' HorizontalGroupByColumnValuesRow) and the row group coordinates are shifted, so later rendering
' must read them only after this runs.
#Region "Imports"

Imports Microsoft.Office.Interop
Imports System.Data.SqlClient

Imports Evdavia.Core
Imports Evdavia.Core.Utility
Imports Evdavia.Core.Xml
Imports Evdavia.Core.Algorithms
Imports Evdavia.Core.Extensions
Imports Evdavia.Core.Patterns

#End Region

Partial Public Class RDAExcelReportRenderer

#Region " Methods "

#Region " Render Methods "

    Private Sub RenderPageFieldRowIfHasPageField()

        ' Reports without a page field are left untouched.
        If (mobjReportDef.PageField Is Nothing) Then Exit Sub

        ' The pivot table anchor and the comment cell are both placed relative to the first
        ' visible render column.
        Dim lngLastLastCol As Long = mobjRenderCols.FirstVisibleColumn.ColumnNumber


        'begin to populate the report
        '----------------------------
        Dim lngPivotTableBaseRow As Long

        Dim lngLastUsedRow As Long

        Dim objPageFieldDataRange As Object


        Dim strMessage As String = ""
        Dim strDefaultPivotTableName As String = "ptPageField"
        Dim intCount As Integer
        Dim intIndex As Integer

        Dim lngInitialHeadingRow As Long

        lngInitialHeadingRow = HeadingRow

        intCount = 0
        ' One row for the caption, one per value, plus one more row. For example, three values
        ' with HeadingRow 4 give 5 rows: PageFieldRow becomes 4, the caption goes in row 5, the
        ' values in rows 6 to 8, and HeadingRow becomes 9.
        intCount = 1 + mlstPageFieldValues.Count + 1


        InsertMultipleRows(mobjSheetTarget.Rows(lngInitialHeadingRow), intCount)
        mobjRowGroupCoords.ShiftCoords(intCount)

        PageFieldRow = lngInitialHeadingRow
        HeadingRow += intCount
        DataStartRow += intCount
        ' Placing the pivot ten rows past the used area keeps its output clear of the report body.
        lngPivotTableBaseRow = UsedRows + 8 + 2

        'write the page field caption
        mobjSheetTarget.Cells(lngInitialHeadingRow + 1, mobjRenderCols.FirstVisibleColumn.ColumnNumber + 1).Value = mobjReportDef.PageField.Name()

        For intIndex = 0 To mlstPageFieldValues.Count - 1
            mobjSheetTarget.Cells(lngInitialHeadingRow + intIndex + 2, mobjRenderCols.FirstVisibleColumn.ColumnNumber + 1).Value = mlstPageFieldValues(intIndex)
        Next


        ' The caption cell heads the range, so the pivot source has one field whose items are the
        ' page field values.
        objPageFieldDataRange = mobjSheetTarget.Range(mobjSheetTarget.Cells(lngInitialHeadingRow + 1, mobjRenderCols.FirstVisibleColumn.ColumnNumber + 1), mobjSheetTarget.Cells(lngInitialHeadingRow + mlstPageFieldValues.Count + 1, mobjRenderCols.FirstVisibleColumn.ColumnNumber + 1))


        ' This is captured before the pivot exists, so the 12+ branch can later delete everything
        ' the pivot added below it.
        lngLastUsedRow = UsedRows


        ' Version 12 and later use PivotCaches.Create with an A1 cell target; older versions use
        ' PivotCaches.Add with an R1C1 text address.
        If GetExcelVersion() >= 12 Then

            'define the pivot cache in the workbook and add the pivot table to worksheet
            mobjWB.PivotCaches.Create(SourceType:=Excel.XlPivotTableSourceType.xlDatabase, SourceData:=objPageFieldDataRange, Version:=3).CreatePivotTable( _
                    TableDestination:=mobjSheetTarget.Cells(lngPivotTableBaseRow, lngLastLastCol), TableName:=strDefaultPivotTableName, DefaultVersion:=3)
        Else

            'define the pivot cache in the workbook and add the pivot table to worksheet
            mobjWB.PivotCaches.Add(SourceType:=Excel.XlPivotTableSourceType.xlDatabase, SourceData:=objPageFieldDataRange).CreatePivotTable( _
                    TableDestination:="'" & mobjSheetTarget.Name & "'!R" & lngPivotTableBaseRow & "C" & lngLastLastCol, TableName:=strDefaultPivotTableName)
        End If

        mobjSheetTarget.Cells(lngPivotTableBaseRow, 1).Select()

        With mobjSheetTarget.PivotTables(strDefaultPivotTableName).PivotFields(1)
            .Orientation = Excel.XlPivotFieldOrientation.xlPageField
            .Position = 1
        End With

        'need to clear all filters in Excel 2007
        If GetExcelVersion() >= 12 Then

            mobjSheetTarget.PivotTables(strDefaultPivotTableName).PivotFields(1).ClearAllFilters()

        End If

        ' Leaving the cache unsaved while refreshing on open makes Excel rebuild the items from
        ' the source cells when the workbook opens.
        mobjSheetTarget.PivotTables(strDefaultPivotTableName).SaveData = False


        mobjSheetTarget.PivotTables(strDefaultPivotTableName).PivotCache.RefreshOnFileOpen = True

        'cut the pivot field elements to paste to the page field sheet
        'select the pivot table range and cut it
        Dim lngStartRow As Long


        If GetExcelVersion() >= 12 Then
            ' In 12+, only the first row of the pivot's full range is moved into the page field
            ' row; the leftover pivot rows are then deleted.
            mobjSheetTarget.Rows(mobjSheetTarget.PivotTables(strDefaultPivotTableName).TableRange2.Row).Select()

            mobjSheetTarget.Rows(mobjSheetTarget.PivotTables(strDefaultPivotTableName).TableRange2.Row).Cut()

            mobjSheetTarget.Rows(mlngPageFieldRow).Select()
            mobjSheetTarget.Paste()
            mobjSheetTarget.Range(lngLastUsedRow + 2 & ":" & UsedRows + 1).Delete()
        Else

            ' In older versions the whole pivot range is cut and inserted at the page field row,
            ' so every row below moves down by this row count.
            lngStartRow = mobjSheetTarget.PivotTables(strDefaultPivotTableName).TableRange2.Rows.Count

            mobjSheetTarget.Rows(mobjSheetTarget.PivotTables(strDefaultPivotTableName).TableRange2.Row & ":" & mobjSheetTarget.PivotTables(strDefaultPivotTableName).TableRange2.Row + mobjSheetTarget.PivotTables(strDefaultPivotTableName).TableRange2.Rows.Count - 1).Select()

            mobjSheetTarget.Application.Selection.Cut()

            'insert then select end of heading range row
            mobjSheetTarget.Rows(mlngPageFieldRow).Select()
            mobjSheetTarget.Application.Selection.Insert(Shift:=Excel.XlDirection.xlDown)

            'hide the rows below the page field and shift the row positions down
            mobjSheetTarget.Rows(mlngPageFieldRow + 1 & ":" & mlngPageFieldRow + lngStartRow - 1).RowHeight = 0

            mobjRowGroupCoords.ShiftCoords(lngStartRow)
            HeadingRow += lngStartRow
            DataStartRow += lngStartRow
            ColumnValuesStartRow += lngStartRow
            HorizontalGroupByColumnValuesRow += lngStartRow
            ' This is shifted too, so the final hiding step targets the moved caption and value
            ' rows.
            lngInitialHeadingRow += lngStartRow
        End If


        With mobjWB
            .ShowPivotTableFieldList = False
        End With


        Dim objPageFieldComment As Object

        'add the page field comment field at the end of the table
        objPageFieldComment = mobjSheetTarget.Range(mobjSheetTarget.Cells(PageFieldRow, lngLastLastCol + 1), mobjSheetTarget.Cells(PageFieldRow, lngLastLastCol + 1))

        ' The comment sits one column right of the pivot anchor on the page field row.
        objPageFieldComment.AddComment()

        strMessage = LangResource.GetResValue("SELECT_MULTIPLE_ITEM_MESSAGE", "You are unable to use the ""Select Multiple Items""" & vbLf & "option due to Pivot Table limitations." & vbLf & vbLf & "Your options are restricted to select either 1 item only" & vbLf & "or or all items for your report.")

        'when the message includes '\n', convert it to a line feed
        If strMessage.Contains("\n") Then
            ' A resource text may hold a literal \n, which Excel comments need as a real line
            ' feed.
            strMessage = strMessage.Replace("\n", vbLf)
        End If


        objPageFieldComment.Comment.Text(Text:=strMessage)

        objPageFieldComment.Comment.Shape.TextFrame.Characters().Font.Bold = False


        ' SetPivotTableAllWord receives the comment cell's value as text.
        Call SetPivotTableAllWord(mobjWB, objPageFieldComment.Value.ToString)

        'hide page field values
        mobjSheetTarget.Rows(lngInitialHeadingRow + 1 & ":" & lngInitialHeadingRow + mlstPageFieldValues.Count + 1).RowHeight = 0

    End Sub


#End Region

#End Region

End Class
