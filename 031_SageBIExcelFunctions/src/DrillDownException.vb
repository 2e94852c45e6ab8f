''' <summary>
''' Exception signalling that the active cell's formula cannot be drilled down.
''' </summary>
Friend Class DrillDownException
    Inherits Exception
    Public Sub New(message As String)
        MyBase.New(message)
    End Sub

    ''' <summary>
    ''' Keeps the causing failure as InnerException.
    ''' </summary>
    Public Sub New(message As String, innerException As Exception)
        MyBase.New(message, innerException)
    End Sub
End Class
