''' <summary>
''' Matches a single ')' as a one-character token. The Parser uses it to check bracket balance, to
''' end a nesting level when building the tree, and to strip redundant brackets. The Scanner uses it
''' to find where a SET(...) reference closes.
''' </summary>
Friend Class CRB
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

  ''' <summary>
  ''' On a match the advance is 1 and start and end both equal pos. Otherwise the out token is
  ''' Nothing and the advance 0, so GetIfMatch moves on to the next matcher in the list.
  ''' </summary>
  Public Function Match(ByRef pos As Integer, ByRef chars() As Char, ByRef instanceifmatch As IToken, ByRef toadvancebyiffound As Integer) As Boolean Implements IToken.Match
    If chars(pos) = ")" Then
      toadvancebyiffound = 1
      mintTokenStart = pos
      mintTokenEnd = pos
      mstrTokenString = chars(pos)
      instanceifmatch = New CRB(mintTokenStart, mintTokenEnd, mstrTokenString)
      Return True
    Else
      instanceifmatch = Nothing
      toadvancebyiffound = 0
      Return False
    End If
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

End Class
