' Splits a GL period expression into tokens and defines the token that represents a run of
' whitespace. GetIfMatch offers one character position to each shared prototype in list order and
' returns the first new token produced. It also reports, through toadvancebyiffound, how many
' characters that token used up. The list order sets the matching priority, and InvalidChars is
' tried last.
Namespace Sage.BI.ExcelFunctions.Financial.GLPeriod

    'contains Tokens and tokens used by GL Period expression
    Friend Class Tokens
        ''' <summary>
        ''' One prototype instance per token kind, built once and shared by every call; the position
        ''' in this list decides which kind wins when several could match.
        ''' </summary>
        Private Shared mlstTokens As List(Of IToken)

        Shared Sub New()
            mlstTokens = New List(Of IToken)
            mlstTokens.Add(New PeriodRangeSeparator())
            mlstTokens.Add(New Spaces())
            mlstTokens.Add(New COMMA())
            mlstTokens.Add(New PeriodSingle())
            mlstTokens.Add(New InvalidChars())
        End Sub

        ''' <summary>
        ''' Returns at the first prototype whose Match succeeds. When none match, the result is
        ''' Nothing and toadvancebyiffound keeps the value the last prototype tried gave it.
        ''' </summary>
        Public Shared Function GetIfMatch(ByRef pos As Integer, ByRef chars As Char(), ByRef toadvancebyiffound As Integer) As IToken
            Dim ObjInstance As IToken = Nothing
            For i As Integer = 0 To mlstTokens.Count - 1
                If mlstTokens(i).Match(pos, chars, ObjInstance, toadvancebyiffound) Then Return ObjInstance
            Next
            Return Nothing
        End Function
    End Class

    Friend Class Spaces
        Implements IToken
        Private mstrTokenString As String
        Private mintTokenStart As Integer
        Private mintTokenEnd As Integer

        Public Sub New()
        End Sub

        Public Sub New(ByVal tokenStart As Integer, ByVal tokenEnd As Integer, ByVal tokenString As String)
            mintTokenStart = tokenStart
            mintTokenEnd = tokenEnd
            mstrTokenString = tokenString
        End Sub

        Public Function Match(ByRef pos As Integer, ByRef chars() As Char, ByRef instanceifmatch As Financial.GLPeriod.IToken, ByRef toadvancebyiffound As Integer) As Boolean _
        Implements Financial.GLPeriod.IToken.Match
            ' A whole run of whitespace starting at pos becomes one token. For example, "a  ,b" at
            ' pos 1 gives start 1, end 2, a two-space string and an advance of 2. pos must index
            ' an element of chars. The prototype's own fields are overwritten as scratch before a
            ' new Spaces instance is returned.
            If Char.IsWhiteSpace(chars(pos)) Then
                toadvancebyiffound = 1
                mintTokenStart = pos
                mintTokenEnd = pos
                mstrTokenString = chars(pos)
                For i As Integer = pos + 1 To chars.Length - 1
                    If Not Char.IsWhiteSpace(chars(i)) Then Exit For
                    toadvancebyiffound += 1
                    mintTokenEnd += 1
                    mstrTokenString &= chars(i)
                Next
                instanceifmatch = New Spaces(mintTokenStart, mintTokenEnd, mstrTokenString)
                Return True
            Else
                ' Both out values are reset so that GetIfMatch never keeps a stale instance or
                ' advance from this token.
                instanceifmatch = Nothing
                toadvancebyiffound = 0
                Return False
            End If
        End Function

        Public ReadOnly Property TokenEndPosition() As Integer Implements Financial.GLPeriod.IToken.TokenEndPosition
            Get
                Return mintTokenEnd
            End Get
        End Property

        Public ReadOnly Property TokenStartPosition() As Integer Implements Financial.GLPeriod.IToken.TokenStartPosition
            Get
                Return mintTokenStart
            End Get
        End Property

        Public ReadOnly Property TokenString() As String Implements Financial.GLPeriod.IToken.TokenString
            Get
                Return mstrTokenString
            End Get
        End Property
    End Class

End Namespace
