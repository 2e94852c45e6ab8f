''' <summary>
''' Application exception whose constructor sets the same fixed HResult code on every instance.
''' </summary>
Friend Class ForceExitException
    Inherits ApplicationException

    Public Sub New()
        HResult = -1147121405
    End Sub
End Class
