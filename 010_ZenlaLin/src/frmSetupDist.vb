' Edits the distribution instructions for the active workbook. A WPF ucSetupDistribution is
' embedded in the shared publishing-directives panel next to a checkbox for automatic distribution
' from scheduled reports. Load wires the panel's buttons, reads the checkbox state from a
' WorkbookPublishingInfo built over the active workbook, makes sure the publishing-directives
' folder exists, and adds the setup control to the grid. Saving stores the setup control first,
' then writes the checkbox back through a fresh WorkbookPublishingInfo and closes. An exception at
' any step is reported and leaves the form open. Each activation also lifts the form topmost for
' about a second.
Imports System.IO
Imports Evdavia.NET.WpfUi.Publishing
Imports Evdavia.NET.Publishing
Imports System.Windows

Public Class frmSetupDist
    Private ucSetupDist As ucSetupDistribution


    Public Sub New()
        ' This call is required by the Windows Form Designer.
        InitializeComponent()
        Me.Width = 690
        Me.Height = 450
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle


    End Sub

    Private Sub frmPublishDirective_Activated(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Activated
        PublishingDirectives1.UpdateLayout()
        ElementHost2.Refresh()
        BringFormToFront()
    End Sub

    ''' <summary>
    ''' Sets TopMost and then clears it after 1000 ms. The form is raised above other windows
    ''' without staying pinned there. A new timer is created on every activation.
    ''' </summary>
    Private Sub BringFormToFront()
        TopMost = True
        'Set it 1 sec....
        Dim bringToTopTimer As New System.Windows.Forms.Timer()
        bringToTopTimer.Interval = 1000
        AddHandler bringToTopTimer.Tick, AddressOf Me.tTopMost_Tick
        bringToTopTimer.Enabled = True
    End Sub

    Private Sub tTopMost_Tick(ByVal sender As Object, ByVal e As EventArgs)
        ' Stop the timer
        CType(sender, System.Windows.Forms.Timer).Enabled = False
        TopMost = False
        sender = Nothing
    End Sub

    Private Sub frmSetupDist_HelpRequested(ByVal sender As Object, ByVal hlpevent As System.Windows.Forms.HelpEventArgs) Handles Me.HelpRequested
        ShowHelpFile()
    End Sub

    Private Sub frmPublishDirective_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            AddHandler PublishingDirectives1.btnOK.Click, AddressOf btnSave_Click
            AddHandler PublishingDirectives1.btnCancel.Click, AddressOf btnClose_Click
            PublishingDirectives1.btnTest.Visibility = Visibility.Collapsed
            ' The scheduler checkbox is shown on this form; its initial state is loaded just below
            ' from the workbook's publishing info.
            PublishingDirectives1.chkAutoDistributeFromScheduler.Visibility = Visibility.Visible


            'Load check box status...
            Dim wbPublishingInfo As New WorkbookPublishingInfo(Globals.ThisAddIn.Application.ActiveWorkbook)
            PublishingDirectives1.chkAutoDistributeFromScheduler.IsChecked = wbPublishingInfo.AutoDistributeFromScheduledReport

            Me.Text = GetResValue("SELECT_DISTRIBUTION_INSTRUCTIONS_FRMSETUPDIST_LOAD", "Select Distribution Instructions")
            'Create ucSetupDist
            Dim sPubDirectivesPath As String = GetPublishingDirectivePath()
            ' Ensures the directives folder exists before its path is handed to the setup control.
            If Not Directory.Exists(sPubDirectivesPath) Then
                Directory.CreateDirectory(sPubDirectivesPath)
            End If

            ucSetupDist = New ucSetupDistribution(Globals.ThisAddIn.Application.ActiveWorkbook, sPubDirectivesPath)
            ' Gives the setup control the same Template and Foreground as the panel's OK button.
            ucSetupDist.SetButtonTemplates(PublishingDirectives1.btnOK.Template, PublishingDirectives1.btnOK.Foreground)
            PublishingDirectives1.gridMain.Children.Add(ucSetupDist)
            ucSetupDist.HorizontalAlignment = HorizontalAlignment.Stretch
            ucSetupDist.VerticalAlignment = VerticalAlignment.Stretch

            'Bitmap assigned to icon
            AssignBitmapToFormIcon(My.Resources.linkSheet, Me)
        Catch ex As Exception
            AppErrorHandler(ex.Message)
        End Try

    End Sub

    Private Sub btnSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Try
            ' The distribution setup is saved first. If that throws, the checkbox setting is not
            ' written and the form stays open.
            ucSetupDist.Save()
            'save settings in wbPubInfo
            Dim wbPublishingInfo As New WorkbookPublishingInfo(Globals.ThisAddIn.Application.ActiveWorkbook)
            ' IsChecked is a nullable Boolean. An unset (Nothing) value would throw on conversion
            ' and be reported by the Catch below.
            wbPublishingInfo.AutoDistributeFromScheduledReport = CType(PublishingDirectives1.chkAutoDistributeFromScheduler.IsChecked, Boolean)
            wbPublishingInfo.Save()

            Me.Close()

        Catch ex As Exception
            AppErrorHandler(ex.Message)
        End Try
    End Sub

    Private Sub btnClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Me.Close()
    End Sub

End Class
