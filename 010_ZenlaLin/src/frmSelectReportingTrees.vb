' A dialog that lets the user tick reporting tree units in the tree file passed to the
' constructor. Load reuses the PublishingDirectives1 WPF panel: it hides the panel's Test button
' and routes the panel's OK and Cancel buttons to this form's handlers. It then wraps a
' checkbox-enabled, non-editable ucReportingTree in a WindowsFormsHost inside the panel's grid. OK
' counts checked nodes under the first root and closes with DialogResult OK only if at least one
' is ticked. Callers then read UserSelections.
Imports Evdavia.NET.WinUI.ReportingTrees
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Forms

Imports System.Runtime.InteropServices

Imports Microsoft.Office.Interop
Imports System.Windows.Forms.Integration
Imports System.Security.Permissions
Imports Blacklight.Wpf.Controls

Public Class frmSelectReportingTrees
    Dim mucReportingTree As ucReportingTree
	Dim mstrTreeFileName As String = ""
    ''' <summary>
    ''' The file name is only stored here and used when Load builds the tree control; the size set
    ''' after InitializeComponent replaces the designer size.
    ''' </summary>
    Public Sub New(ByVal TreeFileName As String)
        InitializeComponent()
        Me.Width = 440
        Me.Height = 420
        MinimumSize = New System.Drawing.Size(240, 200)
        mstrTreeFileName = TreeFileName
    End Sub

    ''' <summary>
    ''' Each activation makes the WPF panel re-run its layout and the host repaint, so the hosted
    ''' tree is redrawn when the form regains focus.
    ''' </summary>
    Private Sub frmManageReportingTrees_Activated(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Activated
        PublishingDirectives1.UpdateLayout()
        ElementHost2.Refresh()
    End Sub

	Private Sub frmSelectReportingTrees_HelpRequested(ByVal sender As Object, ByVal hlpevent As System.Windows.Forms.HelpEventArgs) Handles Me.HelpRequested
		ShowHelpFile()
	End Sub

	Private Sub frmManageReportingTrees_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
		Try
			PublishingDirectives1.btnTest.Visibility = Windows.Visibility.Collapsed
			' These buttons belong to the WPF panel, so they are wired here with AddHandler rather
			' than through a Handles clause.
			AddHandler PublishingDirectives1.btnOK.Click, AddressOf btnOK_Click
			AddHandler PublishingDirectives1.btnCancel.Click, AddressOf btnClose_Click

			Me.Text = GetResValue("SELECT_REP_TREE_FRMSELECTREPORTINGTREES_LOAD", "Select Reporting Tree Units")

			mucReportingTree = New ucReportingTree(GetReportingTreesPath, mstrTreeFileName, False, True)
			mucReportingTree.AutoScroll = True

            Dim WFHosttvPubTree As New System.Windows.Forms.Integration.WindowsFormsHost()
            WFHosttvPubTree.Child = mucReportingTree
            WFHosttvPubTree.HorizontalAlignment = Windows.HorizontalAlignment.Stretch
            WFHosttvPubTree.VerticalAlignment = Windows.VerticalAlignment.Stretch

            PublishingDirectives1.gridMain.Children.Add(WFHosttvPubTree)
            mucReportingTree.Visible = True

            ' Rearranging and editing are turned off and checkboxes turned on, so the hosted tree
            ' serves only for ticking units.
            mucReportingTree.AllowReArrange = False
            mucReportingTree.CheckBoxes = True
            mucReportingTree.AllowEdits = False

			AssignBitmapToFormIcon(My.Resources.reportTree, Me)
		Catch ex As Exception
			AppErrorHandler(ex.Message)
		End Try
	End Sub

	Private Sub btnOK_Click(ByVal sender As Object, ByVal e As System.EventArgs)
		' Find searches all nested controls for one named tvReportingTree, and First throws if
		' none exists.
		Dim tvPublishingTree As System.Windows.Forms.TreeView = mucReportingTree.Controls.Find("tvReportingTree", True).First
		' Only the subtree of Nodes(0) is counted, so the tree needs at least one root node.
		If CountCheckedNodes(tvPublishingTree.Nodes(0)) = 0 Then
			AppInfoMessage(GetResValue("REP_TREE_GENERATE_FRMSELECTREPORTINGTREES_BTNOK_CLICK", "Please select Reporting Tree Units to generate."), GetResValue("SELECT_REP_TREE_FRMSELECTREPORTINGTREES_BTNOK_CLICK", "Select Reporting Tree Units"))
		Else
			Me.DialogResult = System.Windows.Forms.DialogResult.OK
			Me.Close()
		End If
	End Sub

	''' <summary>
	''' Recursive count: the node counts 1 if checked, plus the totals of all its descendants. For
	''' an unchecked root with two checked children, one of which has a checked child, the result is
	''' 0+1+1+1=3.
	''' </summary>
	Public Function CountCheckedNodes(ByVal rootNode As System.Windows.Forms.TreeNode) As Integer
		Dim oChildNode As Windows.Forms.TreeNode
		CountCheckedNodes = 0
		If rootNode.Checked Then CountCheckedNodes = 1
		For Each oChildNode In rootNode.Nodes
			CountCheckedNodes += Me.CountCheckedNodes(oChildNode)
		Next
	End Function

	Private Sub btnClose_Click(ByVal sender As Object, ByVal e As System.EventArgs)
		Me.DialogResult = Windows.Forms.DialogResult.Cancel
		Me.Close()
    End Sub
    Public ReadOnly Property UserSelections As System.Collections.ArrayList
        Get
            Return mucReportingTree.UserSelections
        End Get
    End Property
End Class
