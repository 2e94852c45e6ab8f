Public Class ucWPFReportingTree

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

End Class

Public Class ProgressStatus
    Public Event Status(ByVal Stat As String)
    Public Event Progress(ByVal Prog As Double)
    Public Sub SetStatus(ByVal Stat As String)
        RaiseEvent Status(Stat)
        ' Pumps queued window messages so the new status repaints mid-task; queued user clicks can
        ' also run here.
        System.Windows.Forms.Application.DoEvents()
    End Sub
    Public Sub SetProgress(ByVal Prog As Double)
        RaiseEvent Progress(Prog)
        System.Windows.Forms.Application.DoEvents()
    End Sub
End Class
