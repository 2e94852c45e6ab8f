' Lets the user allocate distributions to a reporting unit. A ucSetupDistRptUnit for the active
' workbook is hosted in the publishing-directives panel. Load sizes the form, wires the panel's OK
' and Cancel buttons, ensures the publishing-directives folder exists, and adds the control to the
' panel's grid. OK fills DistributionDirectives and closes with DialogResult OK. Cancel only
' closes, which leaves a modal dialog's result as Cancel.
Imports System.IO
Imports Evdavia.NET.WpfUi.Publishing
Imports Evdavia.NET.Publishing
Imports System.Windows

Public Class frmSetupDistReportingUnit
    Inherits System.Windows.Forms.Form

    Public Property ReportingUnitGuid As Guid

    Public Property treeFile() As String
    Public Property DistributionDirectives() As String

    Private ucSetupDistribution As ucSetupDistRptUnit

    Public Sub New()
        ' This call is required by the Windows Form Designer.
        InitializeComponent()
    End Sub

    Private Sub frmSetupDistReportingUnit_HelpRequested(ByVal sender As Object, ByVal hlpevent As System.Windows.Forms.HelpEventArgs) Handles Me.HelpRequested
        ShowHelpFile()
    End Sub

    ''' <summary>
    ''' Size and minimum size are set on Load, not in the constructor. Unlike the other setup forms,
    ''' this Load has no Try, so an exception here reaches the caller.
    ''' </summary>
    Private Sub frmSetupDistReportingUnit_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.Width = 480
        Me.Height = 460
        Me.MinimumSize = New System.Drawing.Size(480, 340)
        AddHandler PublishingDirectives1.btnOK.Click, AddressOf btnSave_Click
        AddHandler PublishingDirectives1.btnCancel.Click, AddressOf btnClose_Click
        PublishingDirectives1.btnTest.Visibility = Visibility.Collapsed

        Me.Text = GetResValue("ALLOCATE_DIST_REP_FRMSETUPDISTREPORTINGUNIT_LOAD", "Allocate Distributions for Reporting Unit")

        'Create ucSetupDist
        Dim sPubDirectivesPath As String = GetPublishingDirectivePath()
        If Not Directory.Exists(sPubDirectivesPath) Then
            Directory.CreateDirectory(sPubDirectivesPath)
        End If

        ucSetupDistribution = New ucSetupDistRptUnit(Globals.ThisAddIn.Application.ActiveWorkbook, sPubDirectivesPath)
        PublishingDirectives1.gridMain.Children.Add(ucSetupDistribution)

    End Sub

    Private Sub frmSetupDistReportingUnit_Activated(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Activated
        PublishingDirectives1.UpdateLayout()
    End Sub
    Private Sub btnSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' Writes the property's backing field directly so the caller can read
        ' DistributionDirectives once ShowDialog returns OK.
        _DistributionDirectives = "test;test;test"
        Me.DialogResult = Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub btnClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Me.Close()
    End Sub

End Class
