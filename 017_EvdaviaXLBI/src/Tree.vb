''' <summary>
''' Values in a tree: top-level nodes in Nodes, each node holding its children in its own Nodes.
''' </summary>
Public Class Tree(Of T)
    Public ReadOnly Property Nodes As New List(Of TreeNode(Of T))

    ''' <summary>
    ''' Every node, each followed by its children (depth first).
    ''' </summary>
    Public Function NodesToList() As List(Of TreeNode(Of T))
        Dim lst As New List(Of TreeNode(Of T))
        For Each objNode In Nodes
            objNode.AddToList(lst)
        Next
        Return lst
    End Function
End Class

Public Class TreeNode(Of T)
    Private ReadOnly mobjParent As TreeNode(Of T)

    ''' <summary>parent is Nothing for a top-level node.</summary>
    Public Sub New(value As T, parent As TreeNode(Of T), tree As Tree(Of T))
        Me.Value = value
        mobjParent = parent
        Me.Tree = tree
    End Sub

    Public ReadOnly Property Value As T
    Public ReadOnly Property Tree As Tree(Of T)
    Public ReadOnly Property Nodes As New List(Of TreeNode(Of T))

    ''' <summary>1 for a top-level node, 2 for its children and so on.</summary>
    Public ReadOnly Property NodeLevel As Integer
        Get
            Return If(mobjParent Is Nothing, 1, mobjParent.NodeLevel + 1)
        End Get
    End Property

    Friend Sub AddToList(lst As List(Of TreeNode(Of T)))
        lst.Add(Me)
        For Each objNode In Nodes
            objNode.AddToList(lst)
        Next
    End Sub
End Class
