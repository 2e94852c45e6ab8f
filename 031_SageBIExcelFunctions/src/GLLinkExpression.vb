''' <summary>
''' Parses a GL link expression text once, in the constructor, and keeps the parser, its result code
''' and the resulting expression tree. IsValid and ParseErrorPosition report on that single parse.
''' Evaluate either throws a localized error chosen by the result code, or sums the tree's nodes
''' through the operand evaluator the caller supplies.
''' </summary>
Public Class GLLinkExpression

    Private mstrGLLinkExpressionText As String
    Private mobjGLLinkExpressionTree As GLLinkExpressionTree
    ''' <summary>
    ''' Replaced in the constructor; ParseErrorPosition reads from whichever parser ran the parse.
    ''' </summary>
    Private mobjParser As New Parser
    Private mParseResult As Parser.ParseResult

    Public Sub New(GLLinkExpressionText As String)
        mstrGLLinkExpressionText = GLLinkExpressionText

        Dim objScanner As New Scanner
        Dim lstTokens As List(Of IToken) = objScanner.Scan(GLLinkExpressionText)

        mobjParser = New Parser
        ' Parse receives the tree field along with the text, and only the returned result code is
        ' stored here; Evaluate uses the tree only when that code is Valid.
        mParseResult = mobjParser.Parse(GLLinkExpressionText, mobjGLLinkExpressionTree)
    End Sub

    Public ReadOnly Property LinkText As String
        Get
            Return mstrGLLinkExpressionText
        End Get
    End Property

    Public ReadOnly Property IsValid As Boolean
        Get
            Return mParseResult = Parser.ParseResult.Valid
        End Get
    End Property

    ''' <summary>
    ''' For internal use only
    ''' </summary>
    Friend ReadOnly Property ParseResult As Parser.ParseResult
        Get
            Return mParseResult
        End Get
    End Property

    Public ReadOnly Property ParseErrorPosition As Integer
        Get
            Return mobjParser.ParseErrorPosition
        End Get
    End Property

    Private Sub AssertExpressionValid()
        If IsValid = False Then
            ' Each known failure code has its own message resource. Any other non-valid code falls
            ' through to the general message, which carries the text, the lower-cased code name
            ' and the error position.
            If mParseResult = Parser.ParseResult.InvalidBrackets Then
                Throw New Exception(StringResourceTable.GetStringByResourceID("ERR_PARSE_GLLINK_INVALIDBRACKETS"))
            ElseIf mParseResult = Parser.ParseResult.InvalidSET Then
                Throw New Exception(StringResourceTable.GetStringByResourceID("ERR_PARSE_GLLINK_INVALIDACCOUNTSET"))
            ElseIf mParseResult = Parser.ParseResult.InvalidRange Then
                Throw New Exception(StringResourceTable.GetStringByResourceID("ERR_PARSE_GLLINK_INVALIDACCOUNTRANGE"))
            ElseIf mParseResult = Parser.ParseResult.InvalidExpression Then
                Throw New Exception(StringResourceTable.GetStringByResourceID("ERR_PARSE_GLLINK_INVALIDMATHEXPRESSION"))
            ElseIf mParseResult = Parser.ParseResult.InvalidChars Then
                Throw New Exception(StringResourceTable.GetStringByResourceID("ERR_PARSE_GLLINK_INVALIDCHARACTER"))
            Else
                Throw New Exception(StringResourceTable.GetStringByResourceID("ERR_PARSE_GLLINK_INVALIDGENERAL", _
                    {LinkText, ParseResult.ToString.ToLower, ParseErrorPosition.ToString}))
            End If
        End If
    End Sub

    Public Function Evaluate(ByVal gllinkOperandEvaluate As Func(Of GLLinkOperand, Double)) As Double
        AssertExpressionValid()
        ' Reached only when the parse was Valid; the caller's function supplies the value of each
        ' operand.
        Return Me.mobjGLLinkExpressionTree.Evaluate(gllinkOperandEvaluate)
    End Function

End Class
