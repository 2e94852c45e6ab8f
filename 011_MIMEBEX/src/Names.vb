''' <summary>
''' The defined names of a workbook, or of one sheet (those whose localSheetId is the sheet's Index
''' minus one, as SetNamedRange writes them). Read from the workbook XML on each call.
''' </summary>
Public Class Names
    Private mobjWB As Workbook
    Private mobjSheet As Worksheet

    Friend Sub New(ByVal wb As Workbook)
        mobjWB = wb
    End Sub

    Friend Sub New(ByVal ws As Worksheet)
        mobjWB = ws.Parent
        mobjSheet = ws
    End Sub

    Private Function GetElements() As List(Of XElement)
        Dim all = mobjWB.WBXDocument.Descendants(XName.Get("definedName", worksheetSchema))
        If mobjSheet Is Nothing Then Return all.ToList
        Return all.Where(Function(x) x.@localSheetId = CStr(mobjSheet.Index - 1)).ToList
    End Function

    Public ReadOnly Property Count As Integer
        Get
            Return GetElements().Count
        End Get
    End Property

    ''' <summary>
    ''' One-based, in the order the names stand in the workbook.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal index As Integer) As Name
        Get
            Return New Name(GetElements()(index - 1))
        End Get
    End Property
End Class
