Namespace Global.Evdavia.NET.WinUI

    ''' <summary>
    ''' Takes the place of 007's viewer (whose Show waits on a dialog) for LaunchViewer, which makes the
    ''' viewer by this name: Show picks report 42 at once.
    ''' </summary>
    Public Class ReportViewer
        Public Delegate Sub ReportSelectedEventHandler(ByVal reportId As Long)
        Public Event ReportSelected As ReportSelectedEventHandler
        Public Property CultureCode As String
        Public Property TenantCode As String
        Public Property SystemUser As String
        Public Property RowMaskingApplied As Boolean
        Public ReadOnly SessionVariables As New Dictionary(Of String, String)

        Public Sub AddSessionVariable(ByVal Name As String, ByVal Value As String)
            SessionVariables(Name) = Value
        End Sub

        Public Sub Show()
            RaiseEvent ReportSelected(42)
        End Sub
    End Class
End Namespace
