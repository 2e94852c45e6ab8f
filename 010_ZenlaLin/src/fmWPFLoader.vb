Public Class fmWPFLoader

    Public Sub New()
        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

    ''' <summary>
    ''' Closes itself as soon as it is first shown.
    ''' </summary>
    Private Sub fmWPFLoader_Shown(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Shown
        Close()
    End Sub

End Class
