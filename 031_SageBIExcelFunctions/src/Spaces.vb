''' <summary>
''' Groups consecutive whitespace characters into a single token. The empty-constructor instance
''' acts as the matcher: when the character at pos is whitespace, Match reads forward until a
''' non-whitespace character or the end of the input. It returns a new instance with the inclusive
''' start and end positions and the whitespace exactly as written. The caller advances by the length
''' of the run.
''' </summary>
Friend Class Spaces : Implements IToken

#Region " Member Variables "
    Private mstrTokenString As String
    Private mintTokenStart As Integer
    Private mintTokenEnd As Integer
#End Region

    Public Sub New()
    End Sub

    Sub New(ByVal tokenStart As Integer, ByVal tokenEnd As Integer, ByVal tokenString As String)
        mintTokenStart = tokenStart
        mintTokenEnd = tokenEnd
        mstrTokenString = tokenString
    End Sub

#Region " Interface Implementations "
    ''' <summary>
    ''' pos must be a valid index. For "1\t 2" with pos 1, the run covers a tab and a space, so the
    ''' token spans 1 to 2 and the caller advances 2.
    ''' </summary>
    Public Function Match(ByRef pos As Integer, ByRef chars() As Char, ByRef instanceifmatch As IToken, ByRef toadvancebyiffound As Integer) As Boolean Implements IToken.Match
        If Char.IsWhiteSpace(chars(pos)) Then
            toadvancebyiffound = 1

            mintTokenStart = pos
            mintTokenEnd = pos
            mstrTokenString = chars(pos)

            ' The loop stops at the first non-whitespace character; running off the end of the
            ' array just ends the run.
            For inner As Integer = pos + 1 To chars.Length - 1
                If Char.IsWhiteSpace(chars(inner)) Then
                    toadvancebyiffound += 1
                    mintTokenEnd += 1
                    mstrTokenString += chars(inner)
                Else
                    Exit For
                End If
            Next

            instanceifmatch = New Spaces(mintTokenStart, mintTokenEnd, mstrTokenString)
            Return True
        End If

        ' A non-whitespace character at pos means no token and a zero advance.
        instanceifmatch = Nothing
        toadvancebyiffound = 0
        Return False
    End Function


    Public ReadOnly Property TokenEndPosition() As Integer Implements IToken.TokenEndPosition
        Get
            Return mintTokenEnd
        End Get
    End Property

    Public ReadOnly Property TokenStartPosition() As Integer Implements IToken.TokenStartPosition
        Get
            Return mintTokenStart
        End Get
    End Property

    Public ReadOnly Property TokenString() As String Implements IToken.TokenString
        Get
            Return mstrTokenString
        End Get
    End Property
#End Region

End Class
