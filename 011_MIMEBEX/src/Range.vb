''' <summary>
''' A block of cells on a sheet, kept as its absolute address. Each end is a Cell or an address
''' such as "A1", "$B$2", "A1:C3" or "$C:$C".
''' </summary>
Public Class Range
    Private mobjSheet As Worksheet
    Private mstrAddress As String

    Friend Sub New(ByVal ws As Worksheet, ByVal rangeStart As Object, Optional ByVal rangeEnd As Object = Nothing)
        mobjSheet = ws
        mstrAddress = GetAbsoluteAddress(rangeStart)
        If rangeEnd IsNot Nothing Then mstrAddress &= ":" & GetAbsoluteAddress(rangeEnd)
    End Sub

    Private Shared Function GetAbsoluteAddress(ByVal rangeEnd As Object) As String
        Dim c As Cell = TryCast(rangeEnd, Cell)
        If c IsNot Nothing Then Return "$" & GetColumnNameFromInt(c.ColumnNumber) & "$" & c.RowNumber
        Dim parts As New List(Of String)
        For Each part As String In CStr(rangeEnd).Replace("$", "").Split(":"c)
            Dim col As String = GetAlphaPart(part)
            Dim row As String = Mid(part, col.Length + 1)
            parts.Add(If(col = "", "", "$" & col) & If(row = "", "", "$" & row))
        Next
        Return String.Join(":", parts)
    End Function

    Public ReadOnly Property Address As String
        Get
            Return mstrAddress
        End Get
    End Property

    Public ReadOnly Property Worksheet As Worksheet
        Get
            Return mobjSheet
        End Get
    End Property
End Class
