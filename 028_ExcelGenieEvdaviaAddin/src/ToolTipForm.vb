Public Class ToolTipForm

    Public Sub New(ByVal ToolTip As String, ByVal Duration As Integer, ByVal Left As Long, ByVal Top As Long)
        'Top and Left aren't needed.

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Duration is in milliseconds and must be positive. The first Tick closes the form.
        Me.Timer1.Interval = Duration
        Me.Timer1.Enabled = True
        Me.CenterToParent()
        Me.Label1.Text = ToolTip
    End Sub

    Private Sub Timer1_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        '  Exit after a time
        Me.Close()
    End Sub
End Class
