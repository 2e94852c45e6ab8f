''' <summary>
''' Collects a run of characters that fit no other token class into one token, so the Parser can
''' report where it starts. It is last in the Tokens matcher list. When CharsValid finds one of
''' these tokens, Parse returns InvalidChars and records the token's start as the error position.
''' </summary>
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

  ''' <summary>
  ''' Note sets matched including tokens ORB,SET,AccNr,CRB
  ''' </summary>
  ''' <param name="pos"></param>
  ''' <param name="chars"></param>
  ''' <param name="instanceifmatch"></param>
  ''' <param name="toadvancebyiffound"></param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Function Match(ByRef pos As Integer, ByRef chars() As Char, ByRef instanceifmatch As IToken, ByRef toadvancebyiffound As Integer) As Boolean Implements IToken.Match
    ' A run stops at the first whitespace, letter, digit, '+', '-', '(', ')' or '?'. Example:
    ' '#&1' at pos 0 counts 2, giving token '#&' with end 1 and an advance of 2.
    Dim intTotalInvalidCharsCount As Integer = 0
    For j As Integer = pos To chars.Length - 1
      If Char.IsWhiteSpace(chars(j)) OrElse Char.IsLetterOrDigit(chars(j)) OrElse _
         chars(j) = "+" OrElse chars(j) = "-" OrElse chars(j) = "(" OrElse _
         chars(j) = ")" OrElse chars(j) = "?" Then
        Exit For
      End If

      intTotalInvalidCharsCount += 1

    Next

    ' When the very first character is a stopper, nothing matches and the advance is 0, so the
    ' caller tries no further here.
    If intTotalInvalidCharsCount = 0 Then
      instanceifmatch = Nothing
      toadvancebyiffound = 0
      Return False
    End If

    toadvancebyiffound = intTotalInvalidCharsCount
    mintTokenStart = pos
    ' End is inclusive, hence the minus 1.
    mintTokenEnd = pos + intTotalInvalidCharsCount - 1
    mstrTokenString = New String(chars, mintTokenStart, mintTokenEnd - mintTokenStart + 1)
    instanceifmatch = New InvalidChars(mintTokenStart, mintTokenEnd, mstrTokenString)
    Return True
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
