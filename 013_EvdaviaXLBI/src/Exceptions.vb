''' <summary>
''' Two exception types that carry only a message, passed unchanged to the base Exception.
''' </summary>
Public Class GroupCalculationInvalidException
    Inherits Exception

    Public Sub New(message As String)
        MyBase.New(message)
    End Sub
End Class

Public Class GenieWorkbookNotLicensedException
    Inherits Exception

    Public Sub New(message As String)
        MyBase.New(message)
    End Sub
End Class
