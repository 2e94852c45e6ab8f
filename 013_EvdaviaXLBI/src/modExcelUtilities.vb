Public Module modExcelUtilities
    ''' <summary>
    ''' The sheet row number of the last used row: the used range may start below row 1, so its
    ''' row count alone would leave out the empty rows above it.
    ''' </summary>
    Public Function GetUsedRowsIncludingUnusedFirstRows(ByVal worksheet As Object) As Long
        Dim objUsed As Object = worksheet.UsedRange
        Return CLng(objUsed.Row) + CLng(objUsed.Rows.Count) - 1
    End Function
End Module
