''' <summary>
''' Checks a calculation made of operands (text between separators, e.g. @A@), numbers, the given
''' operator tokens and brackets, and lists the operands it uses.
''' </summary>
Public Class ExpressionParser
    ''' <summary>
    ''' Operator tokens, matched at each position by the longest one that fits; empty strings are
    ''' ignored.
    ''' </summary>
    Private ReadOnly mlstTokens As List(Of String)
    Private ReadOnly mlstOperands As List(Of String)
    ''' <summary>
    ''' A separator character opens an operand that runs to the next occurrence of that same
    ''' character.
    ''' </summary>
    Private ReadOnly mlstSeparators As List(Of Char)

    Private Enum ElementKind
        Operand
        Number
        Token
        OpenBracket
        CloseBracket
    End Enum

    Public Class ParseError
        Public Enum ErrorType
            InvalidCharacter
            InvalidOperand
            MissingOperand
            InvalidExpression
            MissingOpeningBrackets
            MissingClosingBrackets
        End Enum

        Public Sub New(type As ErrorType, errorData As String)
            Me.Type = type
            Me.ErrorData = errorData
        End Sub

        Public ReadOnly Property Type As ErrorType
        Public ReadOnly Property ErrorData As String
    End Class

    Public Class ParseResult
        ''' <summary>
        ''' Parse records every problem it finds, so one expression can yield several errors.
        ''' </summary>
        Public ReadOnly Property Errors As New List(Of ParseError)

        Public ReadOnly Property Success As Boolean
            Get
                Return Errors.Count = 0
            End Get
        End Property
    End Class

    Public Sub New(tokens As List(Of String), operands As List(Of String), separators As List(Of Char))
        mlstTokens = tokens
        mlstOperands = operands
        mlstSeparators = separators
    End Sub

    ''' <summary>
    ''' The operands in the expression with their separators, in the order they appear.
    ''' </summary>
    Default Public ReadOnly Property OperandsInExpression(expression As String) As List(Of String)
        Get
            ' Nothing is passed as the error list, so characters that fit no element are skipped
            ' silently here.
            Return (From e In Split(expression, Nothing) Where e.Key = ElementKind.Operand Select e.Value).ToList
        End Get
    End Property

    Public Function Parse(expression As String) As ParseResult
        Dim result As New ParseResult
        ' A simple state machine: operands, numbers and ")" satisfy the expectation; operators and
        ' "(" demand a following operand.
        Dim blnExpectOperand As Boolean = True
        Dim intOpen As Integer = 0
        ' Unmatched ")" are counted apart from still-open "(". For ")(", the ")" finds intOpen 0
        ' and sets intMissingOpen to 1, then "(" sets intOpen to 1, so both bracket errors are
        ' reported.
        Dim intMissingOpen As Integer = 0

        For Each e In Split(expression, result.Errors)
            Select Case e.Key
                Case ElementKind.Operand, ElementKind.Number
                    If Not blnExpectOperand Then result.Errors.Add(New ParseError(ParseError.ErrorType.InvalidExpression, e.Value))
                    If e.Key = ElementKind.Operand AndAlso Not mlstOperands.Contains(e.Value) Then result.Errors.Add(New ParseError(ParseError.ErrorType.InvalidOperand, e.Value))
                    ' Only digits and a decimal point are allowed, parsed in the invariant
                    ' culture: "1.5" passes, while "1.2.3" (one element from Split) fails.
                    If e.Key = ElementKind.Number AndAlso Not Double.TryParse(e.Value, Globalization.NumberStyles.AllowDecimalPoint, Globalization.CultureInfo.InvariantCulture, Nothing) Then result.Errors.Add(New ParseError(ParseError.ErrorType.InvalidExpression, e.Value))
                    blnExpectOperand = False
                Case ElementKind.Token
                    If blnExpectOperand Then result.Errors.Add(New ParseError(ParseError.ErrorType.MissingOperand, e.Value))
                    blnExpectOperand = True
                Case ElementKind.OpenBracket
                    If Not blnExpectOperand Then result.Errors.Add(New ParseError(ParseError.ErrorType.InvalidExpression, e.Value))
                    intOpen += 1
                    blnExpectOperand = True
                Case ElementKind.CloseBracket
                    If blnExpectOperand Then result.Errors.Add(New ParseError(ParseError.ErrorType.MissingOperand, e.Value))
                    ' A ")" with nothing open is counted as missing an opening bracket, so intOpen
                    ' never goes below zero.
                    If intOpen = 0 Then intMissingOpen += 1 Else intOpen -= 1
                    blnExpectOperand = False
            End Select
        Next

        ' An empty expression, or one ending in an operator or "(", lacks its last operand.
        If blnExpectOperand Then result.Errors.Add(New ParseError(ParseError.ErrorType.MissingOperand, ""))
        ' ErrorData carries the bracket count as text, e.g. "2" for two unclosed "(".
        If intOpen > 0 Then result.Errors.Add(New ParseError(ParseError.ErrorType.MissingClosingBrackets, intOpen.ToString))
        If intMissingOpen > 0 Then result.Errors.Add(New ParseError(ParseError.ErrorType.MissingOpeningBrackets, intMissingOpen.ToString))
        Return result
    End Function

    ''' <summary>
    ''' Cuts the expression into elements; characters that fit no element are reported to errors
    ''' (when given) and skipped. An operand without its closing separator runs to the end.
    ''' </summary>
    Private Function Split(expression As String, errors As List(Of ParseError)) As List(Of KeyValuePair(Of ElementKind, String))
        Dim lst As New List(Of KeyValuePair(Of ElementKind, String))
        Dim s As String = If(expression, "")
        Dim i As Integer = 0

        While i < s.Length
            Dim c As Char = s(i)
            Dim intLength As Integer = 1
            ' This is worked out at every position, but whitespace, separators and brackets are
            ' tested first and take precedence over any token.
            Dim strToken As String = (From t In mlstTokens Where t.Length > 0 AndAlso String.CompareOrdinal(s, i, t, 0, t.Length) = 0 Order By t.Length Descending).FirstOrDefault

            If Char.IsWhiteSpace(c) Then
            ElseIf mlstSeparators.Contains(c) Then
                Dim intEnd As Integer = s.IndexOf(c, i + 1)
                ' For "@A@+1" at i 0, intEnd is 2, so intLength is 3 and the operand is "@A@". For
                ' "@A+1", intEnd is -1, so intLength is 4 and the operand is the whole rest.
                intLength = If(intEnd < 0, s.Length, intEnd + 1) - i
                lst.Add(New KeyValuePair(Of ElementKind, String)(ElementKind.Operand, s.Substring(i, intLength)))
            ElseIf c = "("c Then
                lst.Add(New KeyValuePair(Of ElementKind, String)(ElementKind.OpenBracket, c))
            ElseIf c = ")"c Then
                lst.Add(New KeyValuePair(Of ElementKind, String)(ElementKind.CloseBracket, c))
            ElseIf strToken IsNot Nothing Then
                intLength = strToken.Length
                lst.Add(New KeyValuePair(Of ElementKind, String)(ElementKind.Token, strToken))
            ElseIf Char.IsDigit(c) OrElse c = "."c Then
                ' Digits and dots are taken greedily, so any run of them becomes a single Number
                ' element, validated later in Parse.
                While i + intLength < s.Length AndAlso (Char.IsDigit(s(i + intLength)) OrElse s(i + intLength) = "."c)
                    intLength += 1
                End While
                lst.Add(New KeyValuePair(Of ElementKind, String)(ElementKind.Number, s.Substring(i, intLength)))
            ElseIf errors IsNot Nothing Then
                ' A stray character such as a letter outside separators becomes InvalidCharacter
                ' with that character as its data.
                errors.Add(New ParseError(ParseError.ErrorType.InvalidCharacter, c))
            End If
            ' Whitespace and skipped characters advance by one without adding an element;
            ' operands, tokens and numbers skip their full length.
            i += intLength
        End While
        Return lst
    End Function
End Class
