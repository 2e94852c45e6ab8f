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

    ''' <summary>
    ''' The tree of the trees folder for editing in pnlRepTree: a new one under the given name, or
    ''' the stored one.
    ''' </summary>
    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs)
        If mblnCreateNewTree Then
            mucReportingTree = New ucReportingTree(Nothing, GetReportingTreesPath(), New Global.Evdavia.NET.ReportTreeInterfaces.ReportTreeEntity(mstrTreeFileName, mstrTreeFileName), True, False)
        Else
            mucReportingTree = New ucReportingTree(GetReportingTreesPath(), mstrTreeFileName, True, False)
        End If
        mucReportingTree.Dock = DockStyle.Fill
        Me.pnlRepTree.Controls.Add(mucReportingTree)
    End Sub

    Private Sub btnSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSave.Click
        mucReportingTree.SaveTree()
    End Sub

End Class
