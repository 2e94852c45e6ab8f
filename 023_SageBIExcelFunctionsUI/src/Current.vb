''' <summary>
''' Class to make sure we're using the correct ReportingTreeUIController
''' </summary>
Friend Class Current

    ''' <summary>
    ''' Shared, so every caller sees the same controller; it is Nothing until SetUIController has
    ''' been called.
    ''' </summary>
    Private Shared _controller As ReportingTreeUIController

    Friend Shared Sub SetUIController(ByVal controller As ReportingTreeUIController)
        _controller = controller
    End Sub

    Friend Shared ReadOnly Property Controller() As ReportingTreeUIController
        Get
            Return _controller
        End Get
    End Property

End Class
