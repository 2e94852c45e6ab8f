''' <summary>
''' A workbook's layout generator columns, kept (as a serialised ColumnSet) in one of its custom XML parts.
''' </summary>
Public Class ColumnSet

    ''' <summary>
    ''' Whether the workbook holds a ColumnSet part.
    ''' </summary>
    Public Shared Function ExistsInWorkbook(ByVal workbook As Object) As Boolean
        For i As Integer = 1 To workbook.CustomXMLParts.Count
            Dim objRoot As Object = workbook.CustomXMLParts(i).DocumentElement
            If objRoot IsNot Nothing AndAlso String.Compare(objRoot.BaseName, GetType(ColumnSet).Name, True) = 0 Then Return True
        Next
        Return False
    End Function
End Class
