''' <summary>
''' Exception whose Message property returns exactly the text given to its constructor.
''' </summary>
Public Class UserError
    Inherits Exception
    Sub New(Message As String)
        _message = Message
    End Sub

    Private _message As String = ""

    Public Overrides ReadOnly Property Message As String
        Get
            Return _message
        End Get
    End Property
End Class
