Public Class WhatIfPane
    ''' <summary>
    ''' Name of the workbook this pane belongs to; this class only stores it.
    ''' </summary>
    Private _associatedWorkBookName As String

    Public Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

    Public Property AssociatedWorkBookName As String
        Get
            Return _associatedWorkBookName
        End Get
        Set(value As String)
            _associatedWorkBookName = value
        End Set
    End Property

    ''' <summary>
    ''' The what-if panel's close button closes this pane; What If makes a new one.
    ''' </summary>
    Private Sub WhatIf1_CloseClick() Handles WhatIf1.CloseClick
        For Each cp As Microsoft.Office.Tools.CustomTaskPane In Globals.ThisAddIn.CustomTaskPanes
            If cp.Control Is Me Then
                Globals.ThisAddIn.CustomTaskPanes.Remove(cp)
                Exit For
            End If
        Next
    End Sub

    ''' <summary>
    ''' The panel's minimize button hides this pane; What If shows it again as it was.
    ''' </summary>
    Private Sub WhatIf1_MinimizeClick() Handles WhatIf1.MinimizeClick
        For Each cp As Microsoft.Office.Tools.CustomTaskPane In Globals.ThisAddIn.CustomTaskPanes
            If cp.Control Is Me Then cp.Visible = False
        Next
    End Sub
End Class
