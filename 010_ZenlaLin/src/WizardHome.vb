''' <summary>
''' The earlier wizard's window content (hosted by fmWizard): it asks its window to come to the front, to close, or to
''' show a text after its title. Nothing opens fmWizard (ThisAddIn.mainWizard, which the workbook's close closes, is never
''' set); the wizard is fmWizardMetro with WizardHomeMetro. The earlier screens it would hold are left out of the build
''' (see README), so it shows nothing and has no layout to save.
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
