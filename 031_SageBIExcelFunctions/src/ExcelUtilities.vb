''' <summary>
''' Workbook, sheet and table look-ups on the Excel object model.
''' </summary>
Friend Module ExcelUtilities

    Public Function DoesNameExistInWorkbook(ByVal name As String, ByVal workbook As Object) As Boolean
        Try
            Return workbook.Names.Item(name) IsNot Nothing
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' A name kept for the sheet alone (not one of the workbook's).
    ''' </summary>
    Public Function DoesNameExistInSheet(ByVal name As String, ByVal sheet As Object) As Boolean
        Try
            Return sheet.Names.Item(name) IsNot Nothing
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The text a name holds as a constant: ="Q1" gives Q1.
    ''' </summary>
    Public Function NamedRangeToString(ByVal nameValue As String) As String
        nameValue = Replace(nameValue, "=", "", 1, 1)
        If nameValue.Length >= 2 AndAlso nameValue.StartsWith("""") AndAlso nameValue.EndsWith("""") Then
            nameValue = nameValue.Substring(1, nameValue.Length - 2).Replace("""""", """")
        End If
        Return nameValue
    End Function

    ''' <summary>
    ''' Whether the table (list object) has a column of that heading, in any case.
    ''' </summary>
    Public Function DoesColumnHeadingExistInExcelTable(ByVal heading As String, ByVal table As Object) As Boolean
        For i As Integer = 1 To table.ListColumns.Count
            If String.Compare(CStr(table.ListColumns(i).Name), heading, True) = 0 Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' What separates a worksheet function's arguments in this Excel (the list separator of its settings).
    ''' </summary>
    Public Function GetExcelFunctionArgumentSeparator(ByVal excelApplication As Object) As String
        Return excelApplication.International(Microsoft.Office.Interop.Excel.XlApplicationInternational.xlListSeparator)
    End Function
End Module
