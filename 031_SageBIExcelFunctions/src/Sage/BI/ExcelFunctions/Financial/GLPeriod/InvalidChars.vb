' Catch-all token that gathers a run of characters which are neither whitespace nor digits into
' one token, so a parser can report where bad input begins. Match writes the span into the
' prototype's own fields and then returns a new InvalidChars holding the same values.
Namespace Sage.BI.ExcelFunctions.Financial.GLPeriod
    Friend Class InvalidChars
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
            Dim cnt As Integer = 0
            ' The run stops only at whitespace or a digit, so punctuation is swallowed along with
            ' letters. For example, "ab,1" at pos 0 counts 3 and yields the token "ab,".
            For i As Integer = pos To chars.Length - 1
                If Char.IsWhiteSpace(chars(i)) OrElse Char.IsDigit(chars(i)) Then
                    Exit For
                Else
                    cnt += 1
                End If
            Next
            ' A zero count means the character at pos is itself whitespace or a digit, so this
            ' token declines and leaves that position to others.
            If cnt = 0 Then
                instanceifmatch = Nothing
                toadvancebyiffound = 0
                Return False
            Else
                toadvancebyiffound = cnt
                mintTokenStart = pos
                ' The end position is inclusive: start 5 with cnt 3 gives end 7, and the string
                ' length end-start+1 comes back to 3.
                mintTokenEnd = pos + cnt - 1
                mstrTokenString = New String(chars, mintTokenStart, mintTokenEnd - mintTokenStart + 1)
                instanceifmatch = New InvalidChars(mintTokenStart, mintTokenEnd, mstrTokenString)
                Return True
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
