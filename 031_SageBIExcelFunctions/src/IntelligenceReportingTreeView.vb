' Shows one report tree as a nested tree view and raises events for tree activity and for leaving
' the view. SetTree stores the tree name first, then builds nodes recursively from the root's
' children. Each node's drag data is a path built by GetPath, which relies on that stored name.
' The two height functions let a host size or scroll the control.
Imports Evdavia.NET.ReportTreeInterfaces


Friend Class IntelligenceReportingTreeView
    Inherits UserControl

    Public Sub New()
        InitializeComponent()
        mettvwReportingTree.BorderStyle = BorderStyle.None
        ' Mnemonics are turned off so that an ampersand in a tree name shows as a literal
        ' character and does not become an access-key underline.
        lblTreeName.UseMnemonic = False
        lblFinancialsHeading.Text = StringResourceTable.GetStringByResourceID("LABEL_REPORT_TREE_VIEW_HEADING")
        ' Expanding or collapsing a node raises TreeViewActivity, so the host can react to the
        ' change in the tree's height.
        AddHandler mettvwReportingTree.Expanded, AddressOf tvw_Expanded
        AddHandler mettvwReportingTree.Collapsed, AddressOf tvw_Collapsed
    End Sub

    Friend Event NavigateAwayFromReportingTreeView()
    Public Event TreeViewActivity() 'This event is to notify when some action happens in the treeview
    Private mstrTreeName As String

    Friend Sub SetTree(ByVal treeName As String, ByVal treeRoot As ReportTreeEntity)
        lblTreeName.Text = treeName
        ' The name must be stored before BuildNodes runs, because GetPath puts it at the start of
        ' every node's path.
        mstrTreeName = treeName
        ' The root entity itself gets no node, so the first visible level is its children.
        BuildNodes(Nothing, treeRoot.Children)
        mettvwReportingTree.RefreshTreeView()
    End Sub

    Private Function GetPath(ByVal unit As ReportTreeEntity) As String

        Dim path As List(Of String) = New List(Of String)
        Dim strPath As String = ""
        Dim depDict As Dictionary(Of String, List(Of ReportTreeEntity)) = New Dictionary(Of String, List(Of ReportTreeEntity))
        Dim currUnit As IEntityObject
        path.Clear()

        ' Names are gathered from the unit up through each parent until the top ancestor is
        ' reached.
        path.Add(unit.Name)
        currUnit = unit.Parent
        While Not currUnit Is Nothing
            path.Add(currUnit.Name)
            currUnit = currUnit.Parent
        End While
        If path.Count > 0 Then
            ' The topmost ancestor's name is replaced by the tree name. For tree "Sales", with
            ' root R, child North and grandchild Q1, the list [Q1, North, R] becomes [Q1, North,
            ' Sales], which is reversed and joined as "SALES>NORTH>Q1". A unit with no parent
            ' loses its own name, leaving just the tree name.
            path.RemoveAt(path.Count - 1)
        End If
        path.Add(mstrTreeName)

        path.Reverse()

        strPath = String.Join(">", path.ToArray())
        If Not String.IsNullOrEmpty(strPath) Then
            strPath = strPath.ToUpper
        End If

        Return strPath

    End Function

    Private Sub BuildNodes(ByVal parentNode As MetroStyleTreeNode, ByVal treeUnits As TreeEntityCollection)
        If treeUnits Is Nothing Then Return
        Dim myTreeNode As MetroStyleTreeNode
        For Each unit As ReportTreeEntity In treeUnits
            myTreeNode = New MetroStyleTreeNode()
            myTreeNode.NodeText = unit.Name
            myTreeNode.DragData = GetPath(unit)
            ' Units with no parent node go straight onto the tree view, and the recursion below
            ' attaches deeper levels to their own nodes.
            If parentNode Is Nothing Then
                mettvwReportingTree.Nodes.Add(myTreeNode)
            Else
                parentNode.Nodes.Add(myTreeNode)
            End If
            If Not unit.Children Is Nothing Then BuildNodes(myTreeNode, unit.Children)
        Next

    End Sub

    Private Sub cmdBack_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdBack.Click
        Me.Visible = False
        ' Pending messages are pumped so the hide takes effect before listeners of the event run.
        Application.DoEvents()
        RaiseEvent NavigateAwayFromReportingTreeView()
    End Sub

    Private Sub tvw_Expanded()
        RaiseEvent TreeViewActivity()
    End Sub

    Private Sub tvw_Collapsed()
        RaiseEvent TreeViewActivity()
    End Sub

    Friend Function GetTotalNodeHeightOutOfView()
        Dim totalHeight As Integer = mettvwReportingTree.GetTotalNodesOnTreeViewHeight() - mettvwReportingTree.Height
        ' Clamped at zero. For example, 500 pixels of nodes in a 300-pixel tree gives 200, while
        ' 250 pixels gives 0.
        If totalHeight < 0 Then totalHeight = 0
        Return totalHeight
    End Function

    Friend Function GetHeightRequiredForFullView()
        ' The tree's top offset is added so the result covers everything above the tree inside
        ' this control.
        Return mettvwReportingTree.GetTotalNodesOnTreeViewHeight() + mettvwReportingTree.Top
    End Function

End Class
