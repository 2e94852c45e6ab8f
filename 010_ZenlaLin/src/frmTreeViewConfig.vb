Imports Evdavia.NET.WinUI.ReportingTrees

''' <summary>
''' Form with a tree panel, a preview panel, and Save and Close buttons. It has no control box.
''' </summary>
Public Class frmTreeViewConfig
    Dim mucReportingTree As ucReportingTree
    Dim mblnCreateNewTree As Boolean
    Dim mstrTreeFileName As String

    Private Sub frmTreeViewConfig_HelpRequested(ByVal sender As System.Object, ByVal hlpevent As System.Windows.Forms.HelpEventArgs) Handles Me.HelpRequested
        ShowHelpFile()
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        ' Hides instead of closing, so the same instance can be shown again.
        Me.Hide()
    End Sub

    Public Sub New(ByVal TreeFileName As String, ByVal CreateNewTree As Boolean)

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        mblnCreateNewTree = CreateNewTree

        ' Add any initialization after the InitializeComponent() call.
        mstrTreeFileName = TreeFileName

        ' The Load event is wired here to Form1_Load instead of through Handles.
        AddHandler Me.Load, AddressOf Form1_Load
    End Sub

    Private Sub btnSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSave.Click
    End Sub

End Class
