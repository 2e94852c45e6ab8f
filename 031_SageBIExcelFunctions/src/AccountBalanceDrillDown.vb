' Builds an Excel balance drill-down from data already held in the in-memory store.
' GetDrillExcelData flattens every result set from the MemStore into one 1-based 2-D array: a
' header row, then all data rows, with text columns prefixed so Excel keeps them as text. Execute
' gets that array first, then raises any pending test-hook error or a no-data error before it
' touches the workbook. Only after those checks does it add a sheet after the active one, give it
' a unique name, write the array, turn the range into a table and add the DRILL_ACCOUNTS name.
Imports Sage.BI.Diagnostics
Imports Sage.BI.Data.MemoryDB

Class AccountBalanceDrillDown
    Private _excelApp As Microsoft.Office.Interop.Excel.Application
    Private _memcache As MemStore

    Friend Sub New(excelApp As Microsoft.Office.Interop.Excel.Application, memcache As MemStore)
        _excelApp = excelApp
        _memcache = memcache
    End Sub

    ''' <summary>
    ''' Tries the bare prefix, then prefix(1), prefix(2) and so on, and rescans every worksheet for
    ''' each candidate until one is free; for example, if the prefix and prefix(1) already exist,
    ''' the result is prefix(2).
    ''' </summary>
    Private Function GetDrillSheetName() As String
        Dim drillSheetCleanName As String = StringResourceTable.GetStringByResourceID("LABEL_BALANCE_DRILLDOWN_SHEET_PREFIX")
        Dim drillSheetIndex As Integer = 0
        Dim notFound As Boolean = False

        Do While notFound = False
            notFound = True
            For Each item As Object In _excelApp.ActiveWorkbook.Worksheets
                If item.Name = drillSheetCleanName & If(drillSheetIndex = 0, "", "(" & drillSheetIndex & ")") Then
                    notFound = False
                    Exit For
                End If
            Next
            If notFound = False Then
                drillSheetIndex += 1
            End If
        Loop

        Return drillSheetCleanName & If(drillSheetIndex = 0, "", "(" & drillSheetIndex & ")")

    End Function

    Friend Sub Execute()
        Dim datafromMemcache As Object

        ' Data is fetched before any sheet is added, so the error and no-data checks below leave
        ' the workbook unchanged when they throw.
        datafromMemcache = Me.GetDrillExcelData()
        If FinancialReportingBase.DrillDownToBalanceError IsNot Nothing Then                           'Use only in UT's to verify error from getting the drill down data from memcache.  DO NOT THROW ANOTHER DOTNET EXCEPTION!!!
            Throw FinancialReportingBase.DrillDownToBalanceError
        End If

        If datafromMemcache Is Nothing OrElse datafromMemcache.Length = 0 Then
            Throw New DrillDownException(StringResourceTable.GetStringByResourceID("ERR_DRILL_BALANCE_DRILLDOWN_NODATA"))
        End If

        Dim sht1 As Microsoft.Office.Interop.Excel.Worksheet
        sht1 = CType(_excelApp.ActiveWorkbook.Worksheets.Add(, _excelApp.ActiveWorkbook.ActiveSheet), Microsoft.Office.Interop.Excel.Worksheet)
        sht1.Select()
        sht1.Activate()

        sht1.Name = Me.GetDrillSheetName()

        Dim dataRegion As Object
        ' UBound of the first dimension is countRows + 1, so the range spans the header plus every
        ' data row; for example, 3 data rows and 4 columns give a 1..4 by 1..4 array and the range
        ' A1:D4.
        dataRegion = sht1.Range(sht1.Cells(1, 1), sht1.Cells(1 + UBound(datafromMemcache, 1) - 1, UBound(datafromMemcache, 2)))

        dataRegion.Value = datafromMemcache

        ' The sheet is new and its data starts at A1, so UsedRange covers exactly the written
        ' block; xlYes makes the first row the table headers.
        sht1.ListObjects.Add(Microsoft.Office.Interop.Excel.XlListObjectSourceType.xlSrcRange _
                             , sht1.Range(sht1.Cells(1, 1), sht1.Cells(sht1.UsedRange.Rows.Count, sht1.UsedRange.Columns.Count)) _
                             , , Microsoft.Office.Interop.Excel.XlYesNoGuess.xlYes)

        ' The name is added through the sheet's own Names collection, so it belongs to this drill
        ' sheet and not to the whole workbook.
        sht1.Names.Add("DRILL_ACCOUNTS", , , , , , , , , "=0")
    End Sub

    ''' <summary>
    ''' Returns Nothing when the store has no result sets. Otherwise it sizes the array from the
    ''' first set's column names, so each row in every set may hold no more values than that count.
    ''' </summary>
    Friend Function GetDrillExcelData() As Object(,)
        Dim resultSets As Global.Sage.BI.Data.MemoryDB.IResultSet()
        Dim rcSet As Global.Sage.BI.Data.MemoryDB.IResultSet
        Dim row As Global.Sage.BI.Data.MemoryDB.IResultSetRow
        Dim rowCount As Integer, txtIndexes As List(Of Integer)
        Dim countRows As Integer = 0
        Dim idx As Long
        Dim i As Integer, j As Integer, k As Integer
        Dim stringIndex As Integer

        resultSets = _memcache.GetDrillToAccountBalanceLevelResultSets()
        If resultSets Is Nothing OrElse resultSets.Length = 0 Then Return Nothing

        For Each rcSet In resultSets
            countRows += rcSet.Rows.Count
        Next

        ' Lower bounds of 1 match the layout Excel uses for Range.Value arrays; the extra row is
        ' the header. If every set has zero rows, only the header row is produced.
        Dim dataFromMemcache As Object(,) = CType(Array.CreateInstance(GetType(Object), New Integer() {countRows + 1, resultSets(0).ColumnNames.Length}, New Integer() {1, 1}), Object(,))

        For i = 0 To resultSets(0).ColumnNames.Length - 1
            dataFromMemcache(1, i + 1) = resultSets(0).ColumnNames(i)
        Next


        ' Row 1 holds the column names, so data starts at row 2 and keeps rising across sets,
        ' which stacks them one after another.
        rowCount = 2
        For Each rcSet In resultSets
            For idx = 1 To rcSet.Rows.Count
                ' Rows.Item is zero-based while idx runs from 1, hence idx - 1.
                row = rcSet.Rows.Item(idx - 1)
                For i = 0 To row.Values.Length - 1
                    dataFromMemcache(rowCount, i + 1) = row.Values(i)
                Next
                rowCount += 1
            Next
        Next
        ' prepend string indicators to string values
        ' but first get the column indexes of the string columns
        ' and only check the very first row for strings
        txtIndexes = New List(Of Integer)

        ' Runs only when at least one data row exists. A column whose first data value is Nothing
        ' or not a String is never prefixed, even if later rows hold text.
        If dataFromMemcache.GetUpperBound(0) > 1 Then
            For j = 1 To resultSets(0).ColumnNames.Length
                If dataFromMemcache(2, j) IsNot Nothing AndAlso _
                   GetType(String) = dataFromMemcache(2, j).GetType AndAlso _
                  (Not dataFromMemcache(2, j).ToString.StartsWith("=")) Then        'Prevent adding apostrophie to a character string formula
                    txtIndexes.Add(j)
                End If
            Next
        End If

        For rowCount = 2 To dataFromMemcache.GetUpperBound(0) Step 1
            For Each stringIndex In txtIndexes
                If dataFromMemcache(rowCount, stringIndex) IsNot Nothing Then
                    ' A leading apostrophe makes Excel store the cell as literal text; for
                    ' example, 00123 stays 00123 instead of becoming the number 123. Later rows in
                    ' a chosen column get the prefix even if they begin with "=".
                    dataFromMemcache(rowCount, stringIndex) = "'" & dataFromMemcache(rowCount, stringIndex)
                End If
            Next
        Next

        Return dataFromMemcache
    End Function

End Class
