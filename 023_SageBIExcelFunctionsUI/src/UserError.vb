''' <summary>
''' Exception whose Message returns exactly the text passed to its constructor, instead of the base
''' class's default message.
''' </summary>
Public Class UserError
    Inherits Exception
    Private _message As String = ""

    Public Sub New(ByVal Message As String)
        MyBase.New()
        _message = Message
    End Sub

    Public Overrides ReadOnly Property Message() As String
        Get
            Return _message
        End Get
    End Property

End Class
