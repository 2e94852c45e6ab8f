''' <summary>
''' Represents an account set reference. The Scanner builds it when a SET token is followed by '(',
''' and it spans from SET to the matching ')'. The text between the brackets is held as the set
''' name. Match always fails, so instances come only from the four-argument constructor, and
''' BuildExpressionTreeNodes looks the set up by SetName.
''' </summary>
Friend Class AccSet
  Inherits AccLinkBase
  Implements IToken

  Private mstrTokenString As String
  Private mintTokenStart As Integer
  Private mintTokenEnd As Integer
  Private mstrSetName As String

  Public Sub New()

  End Sub

  ''' <summary>
  ''' tokenString is cut from the original characters, while setName is joined from the texts of the
  ''' tokens inside the brackets.
  ''' </summary>
  Public Sub New(ByVal tokenStart As Integer, ByVal tokenEnd As Integer, ByVal tokenString As String, ByVal setName As String)
    mintTokenStart = tokenStart
    mintTokenEnd = tokenEnd
    mstrTokenString = tokenString
    mstrSetName = setName
  End Sub

  Public ReadOnly Property SetName() As String
    Get
      Return mstrSetName
    End Get
  End Property

  Public Overrides ReadOnly Property Link() As String
    Get
      Return Me.TokenString
    End Get
  End Property

  ''' <summary>
  ''' Always fails with Nothing and an advance of 0.
  ''' </summary>
  Public Function Match(ByRef pos As Integer, ByRef chars() As Char, ByRef instanceifmatch As IToken, ByRef toadvancebyiffound As Integer) As Boolean Implements IToken.Match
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

End Class
