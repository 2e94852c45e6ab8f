Imports Sage.BI.Data

''' <summary>
''' Validates a GL link string and, if it passes, builds the expression tree from its tokens.
''' </summary>
Friend Class Parser

  ''' <summary>
  ''' Start position of the token that failed a check. Only checks that fail on a specific token set
  ''' it.
  ''' </summary>
  Private mintParseErrorPosition As Integer

  Public Enum ParseResult
    Valid = 0
    InvalidBrackets = 1
    InvalidSET = 2
    InvalidRange = 3
    InvalidExpression = 4
    InvalidChars = 5
  End Enum

  Public ReadOnly Property ParseErrorPosition() As Integer
    Get
      Return mintParseErrorPosition
    End Get
  End Property

  ''' <summary>
  ''' Parses GL Link populating expression tree which contains evaluatable logic.
  ''' </summary>
  ''' <param name="GLLink"></param>
  ''' <param name="ExpressionTree"></param>
  ''' <returns>'Valid' enumeration member if parseable otherwise one of the other members shows why the parse failed.</returns>
  ''' <remarks></remarks>
  Public Function Parse(ByVal GLLink As String, ByRef expressionTree As GLLinkExpressionTree) As ParseResult
    ' Spaces are removed and commas become PLUS before the checks, so the checks see "1000 , 2000"
    ' as 1000, PLUS, 2000.
    Dim tokenScanner As New Scanner
    Dim tokens As List(Of IToken) = tokenScanner.Scan(GLLink)
    Dim tokensnoSpaces As List(Of IToken) = StripSpaces(tokens)

    Dim tokensCommaReplaced As List(Of IToken) = ReplaceCOMMAWithPLUS(tokensnoSpaces)

    ' Checks run in this fixed order and the first failure is returned. For example, a link with
    ' unbalanced brackets and bad characters reports InvalidBrackets.
    If BracketsValid(tokensCommaReplaced) = False Then
      Return ParseResult.InvalidBrackets
    End If

    ' The scanner folds every SET immediately followed by "(" into an AccSet. A SET token still
    ' present therefore had no "(" straight after it, for example "SET (A)".
    If AccountSetsValid(tokens) = False Then
      Return ParseResult.InvalidSET
    End If

    If AccRangesValid(tokensCommaReplaced) = False Then
      Return ParseResult.InvalidRange
    End If

    If MathExpressionValid(tokensCommaReplaced) = False Then
      Return ParseResult.InvalidExpression
    End If

    If CharsValid(tokensCommaReplaced) = False Then
      Return ParseResult.InvalidChars
    End If

    ' Passed ByRef, so tokensCommaReplaced is replaced by the pruned list that the tree is built
    ' from.
    StripUnecessaryBrackets(tokensCommaReplaced)
    BuildExpressionTree(expressionTree, tokensCommaReplaced)

    Return ParseResult.Valid

  End Function

  Private Sub BuildExpressionTree(ByRef expressionTree As GLLinkExpressionTree, ByVal tokens As List(Of IToken))
    ' The caller's tree is replaced only here, that is, only when every check passed.
    expressionTree = New GLLinkExpressionTree
    BuildExpressionTreeNodes(expressionTree.Nodes, tokens, 0)
  End Sub

  ''' <summary>
  ''' The node structure in the expression tree is setup in a lineal way from account link operands (i.e. number, range, set) through the outer containing brackets to be.
  ''' two contained brackets.
  ''' This is important in planting nodes in the correct order as nodes from root to leaf must be kept together and the order maintained. Holding children in depth first brothers and so on. 
  ''' </summary>
  ''' <param name="nodes"></param>
  ''' <param name="tokens"></param>
  ''' <param name="fromTokenIndex"></param>
  ''' <returns>Last token as leaf node was planted from. A recursive function so allows parent to get last token.</returns>
  ''' <remarks></remarks>
  Private Function BuildExpressionTreeNodes(ByVal nodes As List(Of GLLinkExpressionTreeNode), _
                                            ByVal tokens As List(Of IToken), _
                                            ByVal fromTokenIndex As Integer) As Integer


    Dim childNode As GLLinkExpressionTreeNode
    Dim accountLinkLeafNode As GLLinkExpressionTreeNode
    Dim intCurrentTokenIndex As Integer = 0
    Dim intLastTokenIndex As Integer = 0
    Dim blnBracket As Boolean = False
    ' Clears the target list, so any nodes already in it are discarded.
    nodes.Clear()

    ' PLUS and MINUS tokens add no nodes. They are only read as the token just before an operand
    ' or bracket.
    For intCurrentTokenIndex = fromTokenIndex To tokens.Count() - 1
      intLastTokenIndex = intCurrentTokenIndex
      If TypeOf (tokens(intCurrentTokenIndex)) Is ORB Then
        blnBracket = True

        ' The sign comes only from the token immediately before "(". For example, "-(1000-2000)"
        ' gives a MINUS bracket node holding 1000 as PLUS and 2000 as MINUS.
        childNode = New GLLinkExpressionTreeNode("", _
                                                 If(intCurrentTokenIndex > 0 AndAlso TypeOf (tokens(intCurrentTokenIndex - 1)) Is MINUS, _
                                                            GLLinkExpressionTreeNode.OperatorTypes.MINUS, _
                                                            GLLinkExpressionTreeNode.OperatorTypes.PLUS), _
                                                 Nothing)

        ' The child call returns the last token it consumed, and the loop resumes after it.
        intLastTokenIndex = BuildExpressionTreeNodes(childNode.Nodes, tokens, intCurrentTokenIndex + 1)
        intCurrentTokenIndex = intLastTokenIndex
        blnBracket = False
        nodes.Add(childNode)

      ElseIf TypeOf tokens(intCurrentTokenIndex) Is AccLinkBase Then
        Dim accountOperand As GLLinkOperand
        If TypeOf tokens(intCurrentTokenIndex) Is AccNrFullOrPartial Then
          Dim accountNumberOperand = New GLFullOrPartAccountNumber(tokens(intCurrentTokenIndex).TokenString, CType(tokens(intCurrentTokenIndex), AccNrFullOrPartial).Link)
          accountOperand = accountNumberOperand
        ElseIf TypeOf tokens(intCurrentTokenIndex) Is AccRange Then
          Dim ac As AccRange = CType(tokens(intCurrentTokenIndex), AccRange)
          Dim accountRangeOperand = New GLAccountRange(tokens(intCurrentTokenIndex).TokenString, ac.FromAccLink, ac.ToAccLink)
          accountOperand = accountRangeOperand
        ElseIf TypeOf tokens(intCurrentTokenIndex) Is AccSet Then
          ' The set is looked up by name when the tree is built. The leaf keeps the object
          ' returned at that time.
          Dim accountSetOperand = ThisAddIn.CurrentWBAccSetManager.GetAccountSet(CType(tokens(intCurrentTokenIndex), AccSet).SetName)
          accountOperand = accountSetOperand

        Else
          ' Every AccLinkBase subtype must have a branch above; a new operand token type needs one
          ' here.
          Throw New Exception("Unhandled acclink operand")
        End If


        accountLinkLeafNode = New GLLinkExpressionTreeNode(tokens(intCurrentTokenIndex).TokenString, _
                                                     If(intCurrentTokenIndex > 0 AndAlso TypeOf (tokens(intCurrentTokenIndex - 1)) Is MINUS, _
                                                     GLLinkExpressionTreeNode.OperatorTypes.MINUS, _
                                                     GLLinkExpressionTreeNode.OperatorTypes.PLUS), _
                                                     accountOperand)
        nodes.Add(accountLinkLeafNode)

      ElseIf TypeOf (tokens(intCurrentTokenIndex)) Is CRB Then
        ' A ")" ends this level only when no "(" opened in this same call is still open.
        If blnBracket = False Then
          Exit For
        End If
      End If
    Next

    ' For a child call that stopped on ")", this is that bracket's index.
    Return intLastTokenIndex

  End Function

  ''' <summary>
  ''' Strips out any unecessary bracketing and leaves open bracketing for the purposes of sorting order of evaluation.
  ''' </summary>
  ''' <param name="tokens"></param>
  ''' <remarks></remarks>
  Private Sub StripUnecessaryBrackets(ByRef tokens As List(Of IToken))
    Dim tokenspruned As New List(Of IToken)

    Dim i As Integer
    For i = 0 To tokens.Count - 1
      ' A bracket pair round a single operand collapses to the operand. For example,
      ' "-(1000)+2000" becomes "-1000+2000", and the MINUS still sits directly before 1000.
      If i + 2 < tokens.Count AndAlso TypeOf tokens(i) Is ORB AndAlso TypeOf tokens(i + 1) Is AccLinkBase AndAlso TypeOf tokens(i + 2) Is CRB Then
        tokenspruned.Add(tokens(i + 1))
        ' Skips the operand and ")" that were just handled; the For adds the final step.
        i = i + 2
      Else
        tokenspruned.Add(tokens(i))
      End If
    Next

    ' Strip outer brackets such as (1000:1234) where everything is nested with entire sentence bounded by brackets
    If tokenspruned.Count > 1 AndAlso TypeOf tokenspruned(0) Is ORB AndAlso TypeOf tokenspruned(tokenspruned.Count - 1) Is CRB AndAlso OuterBracketsMatch(tokenspruned) Then
      tokenspruned.RemoveAt(0)
      tokenspruned.RemoveAt(tokenspruned.Count - 1)
    End If

    ' Continue stripping out unecessary brackets
    If tokenspruned.Count < tokens.Count() Then
      StripUnecessaryBrackets(tokenspruned)
    End If

    ' This ByRef assignment hands the pruned list back to the caller.
    tokens = tokenspruned
  End Sub

  Private Function OuterBracketsMatch(ByVal tokens As List(Of IToken)) As Boolean
    Dim depth As Integer = 0
    For i As Integer = 0 To tokens.Count - 2
      If TypeOf tokens(i) Is ORB Then depth += 1
      If TypeOf tokens(i) Is CRB Then depth -= 1
      If depth = 0 Then Return False
    Next
    Return True
  End Function

  Private Function AccountSetsValid(ByVal tokens As List(Of IToken)) As Boolean
    For Each tk As IToken In tokens
      If TypeOf tk Is [SET] Then
        mintParseErrorPosition = tk.TokenStartPosition
        Return False
      End If
    Next
    Return True
  End Function

  ''' <summary>
  ''' This check runs last, so any earlier failure is reported first.
  ''' </summary>
  Private Function CharsValid(ByVal tokens As List(Of IToken)) As Boolean
    For Each tk As IToken In tokens
      If TypeOf tk Is InvalidChars Then
        mintParseErrorPosition = tk.TokenStartPosition
        Return False
      End If
    Next
    Return True
  End Function

  ''' <summary>
  ''' Removes spaces tokens from list
  ''' </summary>
  ''' <param name="tokens"></param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Private Function StripSpaces(ByVal tokens As List(Of IToken)) As List(Of IToken)
    Dim tokensnSpacesRemoved As New List(Of IToken)
    For Each tk As IToken In tokens
      If TypeOf tk Is Spaces Then
        'skip
      Else
        tokensnSpacesRemoved.Add(tk)
      End If
    Next
    Return tokensnSpacesRemoved
  End Function

  ''' <summary>
  ''' Check that all tokens that should have another following token have one.
  ''' </summary>
  ''' <param name="tokens"></param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Private Function MathExpressionValid(ByVal tokens As List(Of IToken)) As Boolean
    Dim i As Integer
    For i = 0 To tokens.Count - 1
      ' Only these adjacent pairs are rejected: operand operand, "++", "-+", ")" operand, operand
      ' "(", and ")(". Because commas are already PLUS here, "1000, ,2000" fails as "++".
      If i + 1 < tokens.Count AndAlso TypeOf tokens(i) Is AccLinkBase AndAlso TypeOf tokens(i + 1) Is AccLinkBase Then
        mintParseErrorPosition = tokens(i).TokenStartPosition
        Return False
      End If
      If (i + 1 < tokens.Count AndAlso TypeOf tokens(i) Is PLUS AndAlso TypeOf tokens(i + 1) Is PLUS) Then
        mintParseErrorPosition = tokens(i).TokenStartPosition
        Return False
      End If
      If (i + 1 < tokens.Count AndAlso TypeOf tokens(i) Is MINUS AndAlso TypeOf tokens(i + 1) Is PLUS) Then
        mintParseErrorPosition = tokens(i).TokenStartPosition
        Return False
      End If
      If (i + 1 < tokens.Count AndAlso TypeOf tokens(i) Is CRB AndAlso TypeOf tokens(i + 1) Is AccLinkBase) Then
        mintParseErrorPosition = tokens(i).TokenStartPosition
        Return False
      End If
      If (i + 1 < tokens.Count AndAlso TypeOf tokens(i) Is AccLinkBase AndAlso TypeOf tokens(i + 1) Is ORB) Then
        mintParseErrorPosition = tokens(i).TokenStartPosition
        Return False
      End If
      If (i + 1 < tokens.Count AndAlso TypeOf tokens(i) Is CRB AndAlso TypeOf tokens(i + 1) Is ORB) Then
        mintParseErrorPosition = tokens(i).TokenStartPosition
        Return False
      End If
    Next
    Return True
  End Function

  ''' <summary>
  ''' Checks that AccRangeSeparator has an AccNrFullOrPartial preceding and following it.
  ''' </summary>
  ''' <param name="tokens"></param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Private Function AccRangesValid(ByVal tokens As List(Of IToken)) As Boolean
    ' The scanner folds every number, separator, number triple into an AccRange. A separator left
    ' here lacks a plain number on one side, as in "1000:2000:3000", where ":" follows an
    ' AccRange.
    Dim i As Integer
    For i = 0 To tokens.Count - 1
      If TypeOf tokens(i) Is AccRangeSeparator Then
        ' This guard keeps the i - 1 and i + 1 lookups in range.
        If i = 0 OrElse i = tokens.Count - 1 Then
          mintParseErrorPosition = tokens(i).TokenStartPosition
          Return False
        End If
        If Not TypeOf tokens(i - 1) Is AccNrFullOrPartial Then
          mintParseErrorPosition = tokens(i).TokenStartPosition
          Return False
        End If
        If Not TypeOf tokens(i + 1) Is AccNrFullOrPartial Then
          mintParseErrorPosition = tokens(i).TokenStartPosition
          Return False
        End If
      End If
    Next
    Return True
  End Function

  Private Function BracketsValid(ByVal tokens As List(Of IToken)) As Boolean
    Dim intCountOpenBrackets As Integer = 0
    Dim intCountClosingBrackets As Integer = 0

    For Each tk As IToken In tokens
      If TypeOf tk Is ORB Then intCountOpenBrackets += 1
      If TypeOf tk Is CRB Then intCountClosingBrackets += 1

      ' A ")" that comes before its "(" fails at once, for example ")1000(".
      If intCountClosingBrackets > intCountOpenBrackets Then
        mintParseErrorPosition = tk.TokenStartPosition
        Return False
      End If

    Next

    ' The below catches 'missing ending bracket' situations. 
    ' e.g. if we have '((1000:2000 + 49*(2)' then this traps it.
    If intCountOpenBrackets = intCountClosingBrackets Then
      ' OK.
    Else
      Return False
    End If

    Return True

  End Function

  ''' <summary>
  ''' Replaces commas with PLUS as per logic in parser by converting for example "1000, 2000" to "1000 + 2000"
  ''' </summary>
  ''' <param name="tokens"></param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Private Function ReplaceCOMMAWithPLUS(ByVal tokens As List(Of IToken)) As List(Of IToken)
    Dim tokenRepled As New List(Of IToken)
    For Each tk As IToken In tokens
      If TypeOf tk Is COMMA Then
        ' The PLUS keeps the comma's positions and "," text, so error positions still point at the
        ' comma.
        Dim plusToken As PLUS = New PLUS(tk.TokenStartPosition, tk.TokenEndPosition, tk.TokenString)
        tokenRepled.Add(plusToken)
      Else
        tokenRepled.Add(tk)
      End If
    Next
    Return tokenRepled
  End Function

End Class
