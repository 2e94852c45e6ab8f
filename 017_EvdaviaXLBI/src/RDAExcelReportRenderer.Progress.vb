Partial Public Class RDAExcelReportRenderer
    Private mstrProgressDescription As String = ""

    ''' <summary>
    ''' The step being rendered and how far the render has got show in Excel's status bar, which
    ''' goes back to Excel's own text when the render is done.
    ''' </summary>
    Private Sub RDAExcelReportRenderer_ProgressDescription(description As String) Handles Me.ProgressDescription
        mstrProgressDescription = description
    End Sub

    Private Sub RDAExcelReportRenderer_Progress(percent As Double) Handles Me.Progress
        If percent >= 100 Then
            mobjWB.Application.StatusBar = False
        Else
            mobjWB.Application.StatusBar = mstrProgressDescription & " (" & percent & "%)"
        End If
    End Sub
End Class
