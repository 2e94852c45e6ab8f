''' <summary>
''' WinForms host for WizardPaneUI; the ElementHost fills the control.
''' </summary>
Public Class WizardPane
    Public Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

End Class
