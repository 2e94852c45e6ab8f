''' <summary>
''' A tree of MetroStyleTreeNode controls stacked down the view, each child indented under its parent. Clicking a
''' node that has children opens or closes it.
''' </summary>
Friend Class MetroStyleTreeView
    Inherits Panel

    ''' <summary>
    ''' Pixels of indent per level of depth: a node at depth 2 starts 32 px from the left edge.
    ''' </summary>
    Private Const INDENT As Integer = 16

    ''' <summary>
    ''' Raised by node_Click once a node has been toggled and the tree laid out again, so handlers
    ''' see the new layout and can use GetTotalNodesOnTreeViewHeight.
    ''' </summary>
    Public Event Expanded()
    Public Event Collapsed()

    ''' <summary>
    ''' Holds only the top level; each node keeps its children in its own Nodes list, and
    ''' RefreshTreeView must run after nodes are added or moved.
    ''' </summary>
    Private ReadOnly mlstNodes As New List(Of MetroStyleTreeNode)
    Public ReadOnly Property Nodes() As List(Of MetroStyleTreeNode)
        Get
            Return mlstNodes
        End Get
    End Property

    Public Property RowBackgroundColor() As Color
    Public Property RowMouseHoverColor() As Color

    Public Sub New()
        AutoScroll = True
    End Sub

    ''' <summary>
    ''' Links every node to its parent and siblings, sets its plus/minus sign and lays the tree out again.
    ''' </summary>
    Public Sub RefreshTreeView()
        LinkNodes(Nothing, mlstNodes)
        LayoutNodes()
    End Sub

    ''' <summary>
    ''' Height of the nodes shown: the top level and the children of open nodes.
    ''' </summary>
    Public Function GetTotalNodesOnTreeViewHeight() As Integer
        Return ShownHeight(mlstNodes)
    End Function

    ''' <summary>
    ''' Recursive, depth first: siblings are taken from list order, so the first node has no
    ''' previous sibling and the last has no next one.
    ''' </summary>
    Private Sub LinkNodes(ByVal parent As MetroStyleTreeNode, ByVal nodes As List(Of MetroStyleTreeNode))
        For i As Integer = 0 To nodes.Count - 1
            Dim node As MetroStyleTreeNode = nodes(i)
            node.SetParentNode(parent)
            node.SetPreviousSibling(If(i > 0, nodes(i - 1), Nothing))
            node.SetNextSibling(If(i < nodes.Count - 1, nodes(i + 1), Nothing))
            If node.Nodes.Count = 0 Then
                node.hidePlusMinus()
            ElseIf node.Expanded Then
                node.showMinus()
            Else
                node.showPlus()
            End If
            If Not RowBackgroundColor.IsEmpty Then node.BackColor = RowBackgroundColor
            ' Removing each handler before adding it keeps one handler per node when
            ' RefreshTreeView runs more than once; a node with two Click handlers would toggle
            ' twice per click and seem not to open.
            RemoveHandler node.Click, AddressOf node_Click
            AddHandler node.Click, AddressOf node_Click
            RemoveHandler node.MouseEnter, AddressOf node_MouseEnter
            AddHandler node.MouseEnter, AddressOf node_MouseEnter
            RemoveHandler node.MouseLeave, AddressOf node_MouseLeave
            AddHandler node.MouseLeave, AddressOf node_MouseLeave
            LinkNodes(node, node.Nodes)
        Next
    End Sub

    Private Sub LayoutNodes()
        SuspendLayout()
        ' Every node is removed and only the shown ones are added back, so children of closed
        ' nodes are not among the panel's controls.
        Controls.Clear()
        ' AutoScrollPosition.Y is zero or negative, so rows keep their scrolled offset; top is
        ' passed ByRef so each nested call carries on below the last row placed.
        PlaceNodes(mlstNodes, 0, AutoScrollPosition.Y)
        ResumeLayout()
    End Sub

    Private Sub PlaceNodes(ByVal nodes As List(Of MetroStyleTreeNode), ByVal depth As Integer, ByRef top As Integer)
        For Each node As MetroStyleTreeNode In nodes
            node.Left = depth * INDENT
            node.Top = top
            ' Clamped at zero because a deep indent can pass the client width.
            node.Width = Math.Max(ClientSize.Width - node.Left, 0)
            Controls.Add(node)
            top += node.Height
            If node.Expanded Then PlaceNodes(node.Nodes, depth + 1, top)
        Next
    End Sub

    ''' <summary>
    ''' Adds heights the same way PlaceNodes lays them out: three 20 px top nodes, the second open
    ''' with two 20 px children, give 100.
    ''' </summary>
    Private Function ShownHeight(ByVal nodes As List(Of MetroStyleTreeNode)) As Integer
        Dim total As Integer = 0
        For Each node As MetroStyleTreeNode In nodes
            total += node.Height
            If node.Expanded Then total += ShownHeight(node.Nodes)
        Next
        Return total
    End Function

    Private Sub node_Click(ByVal sender As Object, ByVal e As EventArgs)
        Dim node As MetroStyleTreeNode = DirectCast(sender, MetroStyleTreeNode)
        ' A leaf does nothing and raises no event.
        If node.Nodes.Count = 0 Then Return
        node.Expanded = Not node.Expanded
        If node.Expanded Then node.showMinus() Else node.showPlus()
        LayoutNodes()
        If node.Expanded Then RaiseEvent Expanded() Else RaiseEvent Collapsed()
    End Sub

    Private Sub node_MouseEnter(ByVal sender As Object, ByVal e As EventArgs)
        If Not RowMouseHoverColor.IsEmpty Then DirectCast(sender, Control).BackColor = RowMouseHoverColor
    End Sub

    Private Sub node_MouseLeave(ByVal sender As Object, ByVal e As EventArgs)
        ' Goes back to the row colour, or to the panel's own BackColor when no row colour is set.
        If Not RowMouseHoverColor.IsEmpty Then DirectCast(sender, Control).BackColor = If(RowBackgroundColor.IsEmpty, BackColor, RowBackgroundColor)
    End Sub
End Class
