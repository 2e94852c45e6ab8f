''' <summary>
''' Recognizes a plus sign as a one-character token. The empty-constructor instance is used only for
''' matching. Each hit produces a separate PLUS that records the character's position as both start
''' and end, and the "+" text. The caller reads these through the interface properties.
''' </summary>
Friend Class PLUS : Implements IToken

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
    ''' pos must index an existing character. For "3+4" with pos 1 the result spans 1 to 1 and the
    ''' caller advances by one. The matcher's fields are overwritten as a side effect.
    ''' </summary>
    Public Function Match(ByRef pos As Integer, ByRef chars() As Char, ByRef instanceifmatch As IToken, ByRef toadvancebyiffound As Integer) As Boolean Implements IToken.Match
        If chars(pos) = "+" Then
            toadvancebyiffound = 1
            mintTokenStart = pos
            mintTokenEnd = pos
            mstrTokenString = chars(pos)
            instanceifmatch = New PLUS(mintTokenStart, mintTokenEnd, mstrTokenString)
            Return True
        End If
        ' A miss resets the output parameters, so the caller neither stores a token nor moves
        ' forward.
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
