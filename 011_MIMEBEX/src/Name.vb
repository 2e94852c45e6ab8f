''' <summary>
''' One defined name: its name and the text it refers to (such as 'Sheet1'!$A$1:$B$2).
''' </summary>
Public Class Name
    Private mxelName As XElement

    Friend Sub New(ByVal definedName As XElement)
        mxelName = definedName
    End Sub

    Public ReadOnly Property Name As String
        Get
            Return mxelName.@name
        End Get
    End Property

    Public ReadOnly Property Value As String
        Get
            Return mxelName.Value
        End Get
    End Property
End Class
