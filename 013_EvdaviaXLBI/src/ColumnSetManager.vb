''' <summary>
''' A workbook's column set as the layout wizard sets it up: whether the workbook holds one, and
''' whether a column of the data sheet can identify its rows.
''' </summary>
Public Class ColumnSetManager
    Private ReadOnly mobjWB As Object
    Private ReadOnly mstrSheetName As String

    Public Sub New(ByVal workbook As Object, ByVal sheetName As String)
        mobjWB = workbook
        mstrSheetName = sheetName
    End Sub

    Public Function DoesColumnSetExist() As Boolean
        Return ColumnSet.ExistsInWorkbook(mobjWB)
    End Function

    ''' <summary>
    ''' The data sheet's column of that name (see ColumnSet.RawColumns) holds no value twice; blank
    ''' cells do not count. A name that is not a column of the data sheet identifies nothing.
    ''' </summary>
    Public Function IsWannabeIdentifierColumnUnique(ByVal columnName As String) As Boolean
        Dim objColumn As RawColumn = New ColumnSet(mobjWB, mstrSheetName).RawColumns.Find(Function(c) String.Equals(c.Name, columnName, StringComparison.OrdinalIgnoreCase))
        If objColumn Is Nothing Then Return False
        Dim objValues As Object = mobjWB.Names.Item(objColumn.NamedRange).RefersToRange.Value
        Dim lstSeen As New HashSet(Of String)
        For Each objValue As Object In If(TypeOf objValues Is Array, objValues, {objValues})
            Dim strValue As String = Convert.ToString(objValue)
            If strValue <> "" AndAlso Not lstSeen.Add(strValue) Then Return False
        Next
        Return True
    End Function
End Class
