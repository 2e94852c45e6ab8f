''' <summary>
''' Holds the top-level nodes of a parsed GL link expression and evaluates them as a signed sum:
''' each node's value is added, or subtracted when the node's operator is MINUS. For example, nodes
''' worth 50 and MINUS 20 give 30, and an empty list gives 0.
''' </summary>
Friend Class GLLinkExpressionTree

    Private mlstNodes As New List(Of GLLinkExpressionTreeNode)

    Public ReadOnly Property Nodes As List(Of GLLinkExpressionTreeNode)
        Get
            Return mlstNodes
        End Get
    End Property

    Public Function Evaluate(ByVal gllinkOperandEvaluate As Func(Of GLLinkOperand, Double)) As Double
        Dim dblAnswer As Double = 0
        Dim dblNodeAnswer As Double = 0

        For Each objNode As GLLinkExpressionTreeNode In Me.Nodes
            dblNodeAnswer = objNode.Evaluate(gllinkOperandEvaluate)
            If objNode.OperatorType = GLLinkExpressionTreeNode.OperatorTypes.MINUS Then
                dblNodeAnswer = dblNodeAnswer * -1
            End If
            dblAnswer += dblNodeAnswer
        Next

        Return dblAnswer
    End Function
End Class
