''' <summary>
''' Shows publishing progress in a label and a progress bar, fed by events from a publisher and a
''' status tracker that are assigned through two write-only properties. Status text from the
''' publisher is marshalled onto the label's thread when needed. Each handler calls DoEvents so the
''' form repaints while the work continues. Cancel aborts the thread set in ThreadToKillOnCancel, if
''' one is set.
''' </summary>
Public Class frmProgress

    Dim WithEvents _publisher As Global.Evdavia.NET.PublishingEngine.Publisher

    Dim WithEvents _statustracker As ProgressStatus

    Public WriteOnly Property PublisherObject As Global.Evdavia.NET.PublishingEngine.Publisher
        Set(ByVal value As Global.Evdavia.NET.PublishingEngine.Publisher)
            _publisher = value
            prgMarque.Enabled = True
        End Set
    End Property

    Public WriteOnly Property StatusTrackerObject As ProgressStatus
        Set(ByVal value As ProgressStatus)
            _statustracker = value
            ' Assigning a tracker switches the bar to block style with a 0 to 100 range, so
            ' progress can be shown as a percentage.
            prgMarque.Style = ProgressBarStyle.Blocks
            prgMarque.Maximum = 100
            prgMarque.Minimum = 0
            prgMarque.Value = 1
        End Set
    End Property


    Public ThreadToKillOnCancel As Threading.Thread

    Private Sub UpdateLBL(ByVal text As String)
        lblStatus.Text = text
    End Sub

    Private Delegate Sub UpdateLBLDelegate(ByVal text As String)

    Private Sub _publisher_Status(ByVal Value As String) Handles _publisher.Status
        If lblStatus.InvokeRequired Then
            ' The event may be raised off the UI thread, so the update runs through Invoke.
            lblStatus.Invoke(New UpdateLBLDelegate(AddressOf UpdateLBL), New Object() {Value})
        Else
            lblStatus.Text = Value
        End If
        Application.DoEvents()
    End Sub

    Private Sub _statustracker_Progress(ByVal Prog As Double) Handles _statustracker.Progress
        ' Values above 100 are clamped, so 130 shows as 100. CInt rounds the rest, so 42.6 shows
        ' as 43.
        prgMarque.Value = CInt(IIf(Prog > 100, 100, Prog))
        Me.BringToFront()
        Application.DoEvents()
    End Sub

    Private Sub _statustracker_Status(ByVal Stat As String) Handles _statustracker.Status
        lblStatus.Text = Stat
        Me.BringToFront()

        Application.DoEvents()
    End Sub

    Private Sub btnCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        Try
            ' With no thread set, Cancel does nothing.
            If Not (ThreadToKillOnCancel Is Nothing) Then
                ThreadToKillOnCancel.Abort()
            End If

        Catch ex As Exception
            modCommon.AppErrorHandler2(ex, modResource.GetResValue("ERROR_OCCURRED_FRMPROGRESS_BTNCANCEL_CLICK", "Error occurred"))
        End Try
    End Sub

    Private Sub frmProgress_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Here is initialize the Cancel button text. 

        btnCancel.Text = modResource.GetResValue("CANCEL_FRMPROGRESS", "Cancel")
    End Sub
End Class
