Imports System.Data

''' <summary>
''' Resource strings kept in an XML file: each element under the root is a row and its child elements are
''' the row's columns (as the .dat resource files hold Type, Key, Value rows), read through a DataSet.
''' </summary>
Public Class Resources

    ''' <summary>The rows of the file as a zero-based (row, column) table of strings; an empty value is "".</summary>
    Public Function Strings(ByVal FileName As String) As String(,)
        Dim ds As New DataSet()
        ds.ReadXml(FileName)
        Dim table As DataTable = ds.Tables(0)
        Dim result(table.Rows.Count - 1, table.Columns.Count - 1) As String
        For r As Integer = 0 To table.Rows.Count - 1
            For c As Integer = 0 To table.Columns.Count - 1
                result(r, c) = If(IsDBNull(table.Rows(r)(c)), "", CStr(table.Rows(r)(c)))
            Next
        Next
        Return result
    End Function
End Class
