' Shows a dialog for allocating distributions to a reporting unit, hosting a distribution setup
' control inside the shared publishing-directives panel. On load, the panel's OK and Cancel are
' wired to save and close handlers, Test is hidden, and the publishing-directives folder is
' created if absent. The control is then built for the active workbook and that folder. The three
' properties simply store values; within this form only DistributionDirectives is written, by the
' save handler, which then returns OK.
Imports Evdavia.NET.WpfUi.Publishing

Class frmSetupDistReportingUnit

    Private ucSetupDistribution As ucSetupDistRptUnit
    Private _ReportingUnitGuid As Guid
    Private _treeFile As String
    ''' <summary>
    ''' Supplied by the constructor; it gives the directives folder path and the Excel application
    ''' whose active workbook the control uses.
    ''' </summary>
    Private _controller As ReportingTreeUIController
    Private _DistributionDirectives As String


    Public Sub New(ByVal controller As ReportingTreeUIController)

        ' This call is required by the designer.
        InitializeComponent()

        _controller = controller

        ' Add any initialization after the InitializeComponent() call.

    End Sub

    Public Property ReportingUnitGuid() As Guid
        Get
            Return _ReportingUnitGuid
        End Get
        Set(ByVal Value As Guid)
            _ReportingUnitGuid = Value
        End Set
    End Property

    Public Property treeFile() As String
        Get
            Return _treeFile
        End Get
        Set(ByVal Value As String)
            _treeFile = Value
        End Set
    End Property

    Public Property DistributionDirectives() As String
        Get
            Return _DistributionDirectives
        End Get
        Set(ByVal Value As String)
            _DistributionDirectives = Value
        End Set
    End Property

    Private Sub frmSetupDistReportingUnit_HelpRequested(ByVal sender As Object, ByVal hlpevent As System.Windows.Forms.HelpEventArgs) Handles MyBase.HelpRequested
        ShowHelpFile()
    End Sub

    Private Sub frmSetupDistReportingUnit_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim publishDirectivePath As String

        ' Size limits are set at load, so the user can resize the form but not below 480 by 340.
        Me.Width = 480
        Me.Height = 460
        Me.MinimumSize = New Drawing.Size(480, 340)

        ' Handlers are attached in Load, so each load adds one handler to each button.
        AddHandler PublishingDirectives1.btnOK.Click, AddressOf btnSave_Click
        AddHandler PublishingDirectives1.btnCancel.Click, AddressOf btnClose_Click
        PublishingDirectives1.btnTest.Visibility = System.Windows.Visibility.Collapsed

        Me.Text = GetResValue("ALLOCATE_DIST_REP_FRMSETUPDISTREPORTINGUNIT_LOAD", "Allocate Distributions for Reporting Unit")

        publishDirectivePath = _controller.PublishingDirectivePath
        'Create the directory if it doesn't exist.
        If Not System.IO.Directory.Exists(publishDirectivePath) Then
            System.IO.Directory.CreateDirectory(publishDirectivePath)
        End If
        ' The control is built only after the folder is known to exist, so it always receives a
        ' directory that is present.
        ucSetupDistribution = New ucSetupDistRptUnit(_controller.ExcelApplication.ActiveWorkbook, publishDirectivePath)
        PublishingDirectives1.gridMain.Children.Add(ucSetupDistribution)

    End Sub

    Private Sub frmSetupDistReportingUnit_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Activated
        PublishingDirectives1.UpdateLayout()
    End Sub

    Private Sub btnSave_Click(ByVal sender As Object, ByVal e As EventArgs)
        _DistributionDirectives = "test;test;test"
        ' OK tells a ShowDialog caller that Save was chosen; closing through Cancel sets no
        ' result.
        Me.DialogResult = Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub btnClose_Click(ByVal sender As Object, ByVal e As EventArgs)
        Me.Close()
    End Sub
End Class
