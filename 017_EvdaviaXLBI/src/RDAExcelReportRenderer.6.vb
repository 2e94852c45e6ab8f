Imports Evdavia.XLBI.RDA.Designer

Partial Public Class RDAExcelReportRenderer

#Region "Headers and Titles"
    ''' <summary>
    ''' Adds two rows above the column headings and, for each run of columns sharing a group suffix,
    ''' writes a merged heading across that run.
    ''' </summary>
    Private Sub RenderColumnGroupHeadingsIfHaveHorizontalGroupBy()
        'If the report has a horizontal group by column, put in the group by title
        If mobjReportDef.HorizontalGroupByColumn IsNot Nothing Then
            'Key:
            'HorizontalGroupByColumnValuesRow = The spreadsheet row that contains the values for the horizontal group by values
            '                                   Each value will sit on top and be merged across the data columns for a given value from the group by set
            'The distinct group by columns are the suffixs themselves sorted in order.  The groupby data will repeat for each unique suffix change they have.


            Dim ScreenPrevious As Boolean

            Dim StyleInfo As StyleInfo
            Dim GroupByStartEndCol As Long
            ' Starts as a value no real suffix is expected to match, so the first column with a
            ' suffix opens the first group.
            Dim GroupBySuffix As String = "<SOMEREALLYRANDOMSTRING>@$5782490582345294224()&&^"
            Dim GroupByData As String = ""
            Dim GroupDisplayData As String = ""
            ' Rows hold 0 = group data, 1 = first sheet column, 2 = last sheet column, 3 = group
            ' display data; the second index counts groups in the order they are met.
            Dim allColumnsData As Object = Nothing ' defined to capture mutli dim groupby data

            Dim i As Integer


            'Remember what the sheet used to be
            GroupByStartEndCol = HeadingRow

            With mobjSheetTarget
                ' Two rows go in above the heading row. With HeadingRow 5, group values land in
                ' row 5, display data in row 6, and headings move to row 7.
                InsertMultipleRows(.Rows(HeadingRow & ":" & HeadingRow), 2)
                ' Row-group coordinates must shift by the same two rows or they point at the wrong
                ' rows.
                mobjRowGroupCoords.ShiftCoords(2)


                ' The inserted rows can pick up formatting from their neighbours, so both are
                ' cleared before styling.
                With .Rows(GroupByStartEndCol)
                    .ClearFormats()
                End With
                With .Rows(GroupByStartEndCol + 1)
                    .ClearFormats()
                End With

                ' and update the row indexes
                HorizontalGroupByColumnValuesRow = GroupByStartEndCol
                HeadingRow += 2
                DataStartRow += 2


                For Each rdac In mobjRenderCols.ColumnList
                    'By purpose, the Horizontal group by has NO suffix and it is treated the same as all OTHER fields out there.

                    'If the group by column suffix value does not equal the one it had before then that is a new group and we start there
                    If rdac.GroupSuffix <> "" Then

                        ' Only the previous suffix is compared, so a suffix that comes back after
                        ' a different one starts a separate group.
                        If rdac.GroupSuffix <> GroupBySuffix Then
                            If Not IsArray(allColumnsData) Then
                                ' first item
                                ReDim allColumnsData(3, 0)
                            Else
                                ' ReDim Preserve can only resize the last dimension, so each group
                                ' is a column of this array and the four fields are its rows.
                                ReDim Preserve allColumnsData(3, UBound(allColumnsData, 2) + 1)
                            End If

                            allColumnsData(0, UBound(allColumnsData, 2)) = rdac.GroupData
                            allColumnsData(1, UBound(allColumnsData, 2)) = rdac.ColumnNumber
                            allColumnsData(2, UBound(allColumnsData, 2)) = rdac.ColumnNumber
                            allColumnsData(3, UBound(allColumnsData, 2)) = rdac.GroupDisplayData

                            'remember the last group by col suffix and contiue on
                            GroupBySuffix = rdac.GroupSuffix
                        Else
                            ' Spacers do not move the end column, so a spacer after a group's last
                            ' data column stays outside its merged heading.
                            If rdac.ColType <> RDARenderColumn.Type.Spacer Then
                                'here means still workign on the same group by column for crosstab rendering
                                allColumnsData(2, UBound(allColumnsData, 2)) = rdac.ColumnNumber
                            End If
                        End If

                    End If
                Next

                StyleInfo = New StyleInfo

                ' Merging ranges that already hold values makes Excel prompt about discarding
                ' data, so alerts stay off until the original setting is restored below.
                ScreenPrevious = CBool(mobjWB.Application.DisplayAlerts)
                mobjWB.Application.DisplayAlerts = False

                StyleInfo.HAlign = "center"
                StyleInfo.Color = "#FFFFFF"
                StyleInfo.Font = "name:Segoe UI;size:12"
                StyleInfo.BackColor = "#34B233"
                StyleInfo.Border = "TOPWEIGHT:THICK;BOTTOMWEIGHT:THICK;LEFTWEIGHT:THICK;RIGHTWEIGHT:THICK;" _
                & "leftweight:Thin;rightweight:Thin;topweight:Thin;bottomweight:Thin;" _
                & "TOPLINECOLOR:#34B233;BOTTOMLINECOLOR:#FFFFFF;LEFTLINECOLOR:#FFFFFF;RIGHTLINECOLOR:#FFFFFF"

                ' When no column has a suffix the array is never allocated, and the two inserted
                ' rows stay blank.
                If IsArray(allColumnsData) Then
                    For i = LBound(allColumnsData, 2) To UBound(allColumnsData, 2)
                        Dim topCell, suffixDesc, suffixVal, displayAlias As Object

                        topCell = .Range(GetXLCol(allColumnsData(1, i)) & GroupByStartEndCol & ":" & GetXLCol(allColumnsData(2, i)) & GroupByStartEndCol)
                        suffixDesc = .Range(GetXLCol(allColumnsData(1, i)) & CStr(GroupByStartEndCol + 1) & ":" & GetXLCol(allColumnsData(2, i)) & CStr(GroupByStartEndCol + 1))
                        ' Covers both heading rows of the group so one style call formats the
                        ' pair.
                        displayAlias = .Range(GetXLCol(allColumnsData(1, i)) & GroupByStartEndCol & ":" & GetXLCol(allColumnsData(2, i)) & GroupByStartEndCol + 1)
                        topCell.ClearContents()
                        topCell.ClearFormats()
                        suffixDesc.ClearContents()
                        suffixDesc.ClearFormats()

                        For suffixVal = allColumnsData(1, i) To allColumnsData(2, i)
                            .Cells(GroupByStartEndCol, suffixVal).Value = allColumnsData(3, i)
                            .Cells(GroupByStartEndCol + 1, suffixVal).Value = allColumnsData(0, i)
                        Next


                        'Render the group by data value
                        topCell.Value = allColumnsData(0, i)

                        'Set the column heading to the current display value
                        topCell.HorizontalAlignment = -4108
                        topCell.MergeCells = True
                        suffixDesc.Value = allColumnsData(3, i)
                        suffixDesc.HorizontalAlignment = -4108
                        suffixDesc.MergeCells = True
                        RenderDisplayStyle(mobjWB, displayAlias, StyleInfo)
                    Next
                End If


                mobjWB.Application.DisplayAlerts = ScreenPrevious
            End With

        End If

    End Sub

    ''' <summary>
    ''' Writes headings for non-spacer columns from the first measure column onward that have a
    ''' native column set column. The name is taken from AliasName, DesignDisplayNameCalc,
    ''' DesignDisplayName, then Name.
    ''' </summary>
    Private Sub RenderColumnHeadings()
        Dim StyleInfo As New StyleInfo
        Dim XLC As String = ""
        Dim prc As RDARenderColumn
        Dim displayAlias As String
        ' Collects the heading cell addresses so styling is applied once per batch rather than
        ' once per cell.
        Dim saferange As New ExcelSafeRangeBatcher
        Dim batchedCells As String

        'Now do the display columns
        mobjSheetTarget.Rows(HeadingRow).Clear()


        StyleInfo.HAlign = "center"
        StyleInfo.Color = "#FFFFFF"
        StyleInfo.Font = "name:Segoe UI;size:10"
        StyleInfo.BackColor = "#34B233"
        StyleInfo.Border = "TOPWEIGHT:THICK;BOTTOMWEIGHT:THICK;LEFTWEIGHT:THICK;RIGHTWEIGHT:THICK;" _
        & "leftweight:Thin;rightweight:Thin;topweight:Thin;bottomweight:Thin;" _
        & "TOPLINECOLOR:#FFFFFF;BOTTOMLINECOLOR:#FFFFFF;LEFTLINECOLOR:#FFFFFF;RIGHTLINECOLOR:#FFFFFF"

        For Each prc In mobjRenderCols.ColumnList
            If prc.ColumnNumber >= mobjRenderCols.FirstMeasureColumn.ColumnNumber _
              AndAlso prc.ColType <> RDARenderColumn.Type.Spacer _
              AndAlso prc.NativeColumnSetColumn IsNot Nothing Then
                'try to maintain the pivot column label
                displayAlias = prc.NativeColumnSetColumn.Name
                'set the name to some form of display name
                If Not String.IsNullOrEmpty(prc.NativeColumnSetColumn.AliasName) Then
                    displayAlias = prc.NativeColumnSetColumn.AliasName
                ElseIf Not String.IsNullOrEmpty(prc.NativeColumnSetColumn.DesignDisplayNameCalc) Then
                    displayAlias = prc.NativeColumnSetColumn.DesignDisplayNameCalc
                ElseIf Not String.IsNullOrEmpty(prc.NativeColumnSetColumn.DesignDisplayName) Then
                    displayAlias = prc.NativeColumnSetColumn.DesignDisplayName
                End If
                mobjSheetTarget.Range(GetXLCol(prc.ColumnNumber) & HeadingRow).Value = displayAlias

                If prc.ColumnNumber >= mobjRenderCols.FirstMeasureColumn.ColumnNumber Then
                    saferange.AddRange(GetXLCol(prc.ColumnNumber) & HeadingRow)
                End If

            End If
        Next

        For Each batchedCells In saferange.RangeBatchesList
            RenderDisplayStyle(mobjWB, mobjSheetTarget.Range(batchedCells), StyleInfo)
        Next

    End Sub

#End Region

End Class
