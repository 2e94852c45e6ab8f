''' <summary>
''' Shows a report tree in a WinForms TreeView, lets the user drag a node's path text out as a copy,
''' and tells the host about navigation and expand or collapse through events. SetTree must run
''' first: it stores the tree name that GetPath needs, then BuildNodes walks the entity children
''' recursively and tags each node with an upper-cased, "&gt;"-separated path. Because the TreeView
''' cannot scroll, GetHeightRequiredForFullView counts the visible rows so the host can size the
''' control. The back button hides the control before raising NavigateAwayFromReportingTreeView.
''' </summary>
Friend Class IntelligenceReportingTreeViewClassic
    Friend Event NavigateAwayFromReportingTreeView()
    Private mstrTreeName As String
    Public Event TreeViewActivity()
    Friend Sub SetTree(ByVal treeName As String, ByVal treeRoot As Evdavia.NET.ReportTreeInterfaces.ReportTreeEntity)
        Me.lblTreeName.Text = treeName
        mstrTreeName = treeName
        ' The root entity gets no node of its own, so its children become the top-level nodes.
        BuildNodes(Nothing, treeRoot.Children)
    End Sub

    ''' <summary>
    ''' The path is built from the unit up through its Parent chain, so the list starts leaf-first
    ''' and is reversed at the end.
    ''' </summary>
    Private Function GetPath(ByVal unit As Evdavia.NET.ReportTreeInterfaces.ReportTreeEntity) As String

        Dim lstPaths As New List(Of String)
        Dim strPath As String = ""
        Dim folderChildren As New Dictionary(Of String, List(Of Evdavia.NET.ReportTreeInterfaces.ReportTreeEntity))
        lstPaths.Clear()
        lstPaths.Add(unit.Name)
        Dim theParent As Evdavia.NET.ReportTreeInterfaces.IEntityObject = unit.Parent
        Do Until theParent Is Nothing
            lstPaths.Add(theParent.Name)
            theParent = theParent.Parent
        Loop

        ' The last entry is the topmost ancestor, and it is replaced by the tree name. For
        ' example, Sales under Revenue under the root, with tree name "P&L", gives [Sales,
        ' Revenue, root], then [Sales, Revenue, P&L], and finally "P&L>REVENUE>SALES". A unit with
        ' no parent loses its own name and yields only the tree name.
        If lstPaths.Count > 0 Then
            lstPaths.RemoveAt(lstPaths.Count - 1)
        End If

        lstPaths.Add(mstrTreeName)
        lstPaths.Reverse()
        strPath = String.Join(">", lstPaths.ToArray)
        If Not String.IsNullOrEmpty(strPath) Then
            strPath = strPath.ToUpper
        End If
        Return strPath
    End Function

    Private Sub BuildNodes(ByVal parentNode As TreeNode, ByVal treeUnits As Evdavia.NET.ReportTreeInterfaces.TreeEntityCollection)
        If treeUnits Is Nothing Then Return
        Dim newNode As TreeNode
        For Each unit As Evdavia.NET.ReportTreeInterfaces.ReportTreeEntity In treeUnits
            newNode = New TreeNode()

            newNode.Text = unit.Name
            newNode.Tag = GetPath(unit)

            ' A Nothing parentNode marks the top level of the recursion.
            If parentNode Is Nothing Then
                Me.tvwReportingTree.Nodes.Add(newNode)
            Else
                parentNode.Nodes.Add(newNode)
            End If

            If unit.Children IsNot Nothing Then
                BuildNodes(newNode, unit.Children)
            End If
        Next
    End Sub

    Private Sub cmdBack_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdBack.Click
        Me.Visible = False
        ' Lets the hidden control repaint before the host's handlers run.
        System.Windows.Forms.Application.DoEvents() ' flush form to screen

        RaiseEvent NavigateAwayFromReportingTreeView()
    End Sub


    Public Sub New()

        InitializeComponent()

        ' Turning off mnemonics makes an "&" in a tree name show literally.
        Me.lblTreeName.UseMnemonic = False
        Me.lblFinancialsHeading.Text = StringResourceTable.GetStringByResourceID("LABEL_REPORT_TREE_VIEW_HEADING")
        ' With scrolling off, the host must size the control from GetHeightRequiredForFullView.
        Me.tvwReportingTree.Scrollable = False
        Me.tvwReportingTree.Cursor = Cursors.Hand
        Me.tvwReportingTree.HideSelection = True
    End Sub
    Friend Function GetHeightRequiredForFullView()
        ' For example, three top nodes with one of them expanded to show two children gives 5
        ' rows; with ItemHeight 16 and Top 40 this returns 120.
        Return GetDisplayedNodesCount() * tvwReportingTree.ItemHeight + tvwReportingTree.Top
    End Function

    Private Function GetDisplayedNodesCount(Optional ByVal nodes As TreeNodeCollection = Nothing) As Integer
        Dim nodecount As Integer = 0
        If nodes Is Nothing Then nodes = tvwReportingTree.Nodes
        For Each tn As TreeNode In nodes
            nodecount += 1
            ' Children count only when their parent is expanded, so collapsed branches add
            ' nothing.
            If tn.IsExpanded Then nodecount += GetDisplayedNodesCount(tn.Nodes)
        Next
        Return nodecount
    End Function

    Private Sub tvwReportingTree_AfterCollapse(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles tvwReportingTree.AfterCollapse
        RaiseEvent TreeViewActivity()
    End Sub

    Private Sub tvwReportingTree_AfterExpand(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles tvwReportingTree.AfterExpand
        RaiseEvent TreeViewActivity()
    End Sub
    Private mblnDragMode As Boolean = False

    Private Sub tvwReportingTree_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles tvwReportingTree.MouseDown
        Dim tv As TreeView = CType(sender, TreeView)
        If tv Is Nothing Then Return
        ' Dragging starts on mouse down, and it only starts over a node that has a Tag, which is
        ' the path string from GetPath.
        Dim tvht As TreeViewHitTestInfo = tvwReportingTree.HitTest(e.Location)
        Dim node As TreeNode = tvht.Node
        If Not node Is Nothing AndAlso Not node.Tag Is Nothing Then
            tv.SelectedNode = node ' makes the node to be selected while drag event occurs
            tv.DoDragDrop(node.Tag, DragDropEffects.Copy)
        End If
    End Sub

    Private Sub tvwReportingTree_MouseHover(ByVal sender As Object, ByVal e As System.EventArgs) Handles tvwReportingTree.MouseHover
    End Sub

    Private Sub tvwReportingTree_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles tvwReportingTree.MouseLeave
    End Sub

    Private Sub IntelligenceReportingTreeViewClassic_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Gives the tree keyboard focus as soon as the control loads.
        Me.tvwReportingTree.Focus()
    End Sub

End Class
