''' <summary>
''' The wizard window's WPF content (hosted by fmWizard): it asks its window to come to the front,
''' to close, or to show a text after its title. The layout designer screens it would hold are not
''' in this build (see README), so there is no unsaved layout to save.
''' </summary>
Public Class WizardHome
    Inherits System.Windows.Controls.UserControl

    Public Event BringFormToFront()
    Public Event CloseForm()
    Public Event AppendTitle(ByVal TextToAppend As String)

    ''' <summary>True when the window may close (the open layout, if any, is saved).</summary>
    Public Function SaveReportLayout() As Boolean
        Return True
    End Function

    Public Sub ShowHelpFile()
        modCommon.ShowHelpFile()
    End Sub
End Class
