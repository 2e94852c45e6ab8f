''' <summary>
''' Holds an account range that the Scanner builds from an account number, a range separator and a
''' second account number. Match always fails, so instances come only from the constructor. Link is
''' the full range text, and the two end numbers are kept separately for the parser's GLAccountRange
''' operand.
''' </summary>
Friend Class AccRange
  Inherits AccLinkBase
  Implements IToken

  Private mstrTokenString As String
  Private mintTokenStart As Integer
  Private mintTokenEnd As Integer
  ''' <summary>
  ''' The from and to texts without the separator, which BuildExpressionTreeNodes passes to
  ''' GLAccountRange.
  ''' </summary>
  Private mstrFromAccLink As String
  Private mstrToAccLink As String

  ''' <summary>
  ''' The Scanner passes the first number's start and the second number's end. tokenString
  ''' concatenates all three texts, so separator spacing is kept, as in '1000 TO 2000'.
  ''' </summary>
  Public Sub New(ByVal tokenStart As Integer, ByVal tokenEnd As Integer, ByVal tokenString As String, ByVal fromAccLink As String, ByVal toAccLink As String)
    mintTokenStart = tokenStart
    mintTokenEnd = tokenEnd
    mstrTokenString = tokenString
    mstrFromAccLink = fromAccLink
    mstrToAccLink = toAccLink
  End Sub

  Public Overrides ReadOnly Property Link() As String
    Get
      Return Me.TokenString
    End Get
  End Property

  Public ReadOnly Property FromAccLink() As String
    Get
      Return mstrFromAccLink
    End Get
  End Property

  Public ReadOnly Property ToAccLink() As String
    Get
      Return mstrToAccLink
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
