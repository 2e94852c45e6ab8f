' Resolves a workbook-level defined name into a Range on the active workbook, which must be set
' first. The name's stored reference is split into a sheet name and an address.
Imports DocumentFormat.OpenXml.Packaging

Public Class Application

    Private mobjWB As Workbook
    Property ActiveWorkbook() As Workbook
        Get
            Return mobjWB
        End Get
        Set(ByVal value As Workbook)
            mobjWB = value
        End Set
    End Property

    Default ReadOnly Property Range(ByVal rangeName As String) As Range
        Get
            Dim myXLDefName As Name = Nothing
            Dim myName As String
            ' Walks from last to first without exiting early, so when names repeat, the
            ' lowest-indexed match is the one kept.
            For rowID = mobjWB.Names.Count To 1 Step -1
                If mobjWB.Names(rowID).Name = rangeName Then
                    myXLDefName = mobjWB.Names(rowID)
                End If
            Next
            If myXLDefName Is Nothing Then
                Throw New Exception("Invalid named range")
            End If
            myName = Split(myXLDefName.Value, "!")(0)
            myName = Replace(myName, "'", "")
            Dim addrStr As String = Split(myXLDefName.Value, "!")(1)
            Return New Range(mobjWB.Sheets.Item(myName), addrStr)
        End Get
    End Property

End Class
