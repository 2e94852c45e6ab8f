' Lets the user pick a single unit from a reporting tree rooted at a given entity. A WinForms tree
' control is hosted inside a WPF publishing-directives panel. Load hides the panel's test button,
' wires the panel's OK and Cancel buttons to this form's handlers, and wraps the tree in a
' WindowsFormsHost added to the panel's grid. OK takes the selected node's Tag as the chosen
' ReportTreeEntity and closes with DialogResult OK. Cancel closes with DialogResult Cancel.
' Activation forces a panel layout update and an element host refresh.
Imports Evdavia.NET.WinUI.ReportingTrees
Imports Evdavia.NET.ReportTreeInterfaces
Imports Evdavia.NET.Publishing
Imports System.Windows.Forms.Integration
Imports System.Windows

Public Class frmSelectReportingTreeUnit

    Private mucReportingTree As ucReportingTree
    Private mobjRootUnit As ReportTreeEntity = Nothing
    Private mobjSelectedUnit As ReportTreeEntity = Nothing

    ''' <summary>
    ''' Stays Nothing unless OK is pressed while a node is selected.
    ''' </summary>
    Public ReadOnly Property SelectedReportTreeUnit() As ReportTreeEntity
        Get
            Return mobjSelectedUnit
        End Get
    End Property

    Public Sub New(ByVal RootUnit As ReportTreeEntity)
        ' This call is required by the Windows Form Designer.
        InitializeComponent()
        Me.Width = 440
        Me.Height = 420
        Me.MinimumSize = New System.Drawing.Size(240, 200)
        ' Add any initialization after the InitializeComponent() call.
        mobjRootUnit = RootUnit

    End Sub

    Private Sub frmManageReportingTrees_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Activated
        PublishingDirectives1.UpdateLayout()
        ElementHost2.Refresh()
    End Sub

    ''' <summary>
    ''' ''' UI-EXCEPTION :
    ''' defined at UI level handling centeralized
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="hlpevent"></param>
    ''' <remarks></remarks>
    Private Sub frmSelectReportingTrees_HelpRequested(ByVal sender As Object, ByVal hlpevent As System.Windows.Forms.HelpEventArgs) Handles Me.HelpRequested
        ShowHelpFile()
    End Sub

    Private Sub frmManageReportingTrees_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            'For Selection of Reporting tree Rootnode only
            PublishingDirectives1.btnTest.Visibility = Visibility.Collapsed
            ' The buttons belong to the embedded WPF panel, so they are wired here at runtime.
            ' Load runs once per form instance, so each handler is attached once.
            AddHandler PublishingDirectives1.btnOK.Click, AddressOf btnOK_Click
            AddHandler PublishingDirectives1.btnCancel.Click, AddressOf btnClose_Click

            Me.Text = GetResValue("SELECT_REP_TREE_FRMSELECTREPORTINGTREEUNIT_LOAD", "Select Reporting Tree Unit")

            mucReportingTree = New ucReportingTree(mobjRootUnit)
            mucReportingTree.AutoScroll = True

            ' WindowsFormsHost lets the WinForms tree sit inside the WPF grid, and Stretch
            ' alignment makes it fill the grid cell.
            Dim oHost As New WindowsFormsHost
            oHost.Child = mucReportingTree
            oHost.HorizontalAlignment = HorizontalAlignment.Stretch
            oHost.VerticalAlignment = VerticalAlignment.Stretch
            PublishingDirectives1.gridMain.Children.Add(oHost)
            mucReportingTree.Visible = True
            mucReportingTree.AllowReArrange = False
            ' Checkboxes are off because a single choice is read from SelectedNode in btnOK_Click,
            ' not from checked items.
            mucReportingTree.CheckBoxes = False
            mucReportingTree.AllowEdits = False

            'Bitmap assigned to icon
            AssignBitmapToFormIcon(My.Resources.reportTree, Me)
        Catch ex As Exception
            ' A failure anywhere above is only reported, and the form stays open, possibly without
            ' a tree.
            AppErrorHandler(ex.Message)
        End Try
    End Sub

    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' Searches every nesting level for the inner TreeView by name. First() throws
        ' InvalidOperationException if no control named tvReportingTree exists.
        Dim tvTree As TreeView = CType(mucReportingTree.Controls.Find("tvReportingTree", True).First(), TreeView)
        ' With no selection, the user is told to pick a unit and the dialog stays open.
        If tvTree.SelectedNode Is Nothing Then
            AppInfoMessage(GetResValue("SELECT_REP_TREE_FRMSELECTREPORTINGTREEUNIT_TITLE", "Please select Reporting Tree Unit"), _
            GetResValue("SELECT_REP_TREE_FRMSELECTREPORTINGTREEUNIT_BTNOK_CLICK", "Select Reporting Tree Unit"))
            Return
        End If
        ' Each node's Tag must hold a ReportTreeEntity, otherwise CType throws
        ' InvalidCastException.
        mobjSelectedUnit = CType(tvTree.SelectedNode.Tag, ReportTreeEntity)
        ' DialogResult is set before Close so that a ShowDialog caller sees OK and can then read
        ' SelectedReportTreeUnit.
        Me.DialogResult = Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub btnClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub


End Class
