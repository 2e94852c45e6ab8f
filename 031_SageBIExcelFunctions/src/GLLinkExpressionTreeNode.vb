''' <summary>
''' One node of a link expression tree. A leaf holds one operand. A bracket node holds only its
''' child nodes, and its own operand is Nothing.
''' </summary>
Friend Class GLLinkExpressionTreeNode

  Private mstrLink As String
  Private mOperator As OperatorTypes
  Private mOperand As GLLinkOperand
  Private mlstNodes As New List(Of GLLinkExpressionTreeNode)

  Public Enum OperatorTypes
    PLUS = 1
    MINUS = 2
  End Enum

  Public ReadOnly Property OperatorType() As OperatorTypes
    Get
      Return mOperator
    End Get
  End Property

  ''' <summary>
  ''' Initialises when it is a Leaf, i.e. just containing an Account Link or Account Set Name. The Account LInk can be full, an Account Set Name or partial.
  ''' Nodes should be from the root node downwards with operators set accordingly to negate account links or account sets.
  ''' The ordering is important such that nodes leading from the root to lower nodes must be planted in the correct order.
  ''' </summary>
  ''' <param name="link">The appropriate account link or account set name or a partial link</param>
  ''' <param name="operatorType"></param>
  ''' <param name="gllinkOperand">The appropriate concrete operand such as an account range, a full account number, an account set or a partial account number. This is then the responsibilty of appropriate processing and expansion when evaluating the tree.</param>
  ''' <remarks></remarks>
  Public Sub New(ByVal link As String, ByVal operatorType As OperatorTypes, ByVal gllinkOperand As GLLinkOperand)
    mstrLink = link
    mOperator = operatorType
    mOperand = gllinkOperand
  End Sub

  Public ReadOnly Property IsLeaf() As Boolean
    Get
      ' Leaf status comes only from the child count, not from whether an operand is set.
      Return (Me.Nodes.Count = 0)
    End Get
  End Property

  Public ReadOnly Property Link() As String
    Get
      Return mstrLink
    End Get
  End Property

  Public ReadOnly Property LinkOperand() As GLLinkOperand
    Get
      Return mOperand
    End Get
  End Property

  Public ReadOnly Property Nodes() As List(Of GLLinkExpressionTreeNode)
    Get
      Return mlstNodes
    End Get
  End Property

  ''' <summary>
  ''' Evaluates appropriately according to the node structure and operators associated with each node.
  ''' The link operand is an interface type for representing an account range, a partial or full account number, or an account set name.
  ''' The evaluation of these link operands and amounts is achieved by passing in a function which performs this. This 
  ''' is useful in that you can use this for multiple periods and different tasks that need to be performed as an end period value would be only one of the 
  ''' requirements for different values such as forecast values.
  ''' </summary>
  ''' <param name="gllinkOperandEvaluate">A function that returns value of a single account link.</param>
  ''' <remarks></remarks>
  Public Function Evaluate(ByVal gllinkOperandEvaluate As Func(Of GLLinkOperand, Double)) As Double
    Dim dblTotal As Double = 0
    Dim dblValue As Double = 0
    Dim coNode As GLLinkExpressionTreeNode

    If Me.IsLeaf Then
      ' An account set is evaluated through its own Evaluate, which receives the same per-operand
      ' function instead of the set being passed to that function directly.
      If TypeOf Me.LinkOperand Is GLAccountSet Then
        dblTotal += CType(Me.LinkOperand, GLAccountSet).Evaluate(gllinkOperandEvaluate)
      Else
        dblTotal += gllinkOperandEvaluate(Me.LinkOperand)
      End If

    Else
      For Each coNode In Me.Nodes
        dblValue = coNode.Evaluate(gllinkOperandEvaluate)

        ' The parent applies a child's sign, so a node's own Evaluate always returns its unsigned
        ' value. Example: children 1000 (PLUS, value 50) and 2000 (MINUS, value 20) total 30.
        If coNode.OperatorType = OperatorTypes.MINUS Then
          dblValue = dblValue * -1
        End If

        dblTotal += dblValue

      Next

    End If

    Return dblTotal

  End Function

End Class
