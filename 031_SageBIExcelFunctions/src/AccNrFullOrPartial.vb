''' <summary>
''' Scans a run of account-number characters into one token whose Link is the matched text. The
''' parameterless instance sits in the Tokens matcher list and acts as a prototype. Match records
''' positions on that prototype, then returns a fresh instance holding start, end and text. The
''' Scanner may later merge two of these around a separator into an AccRange.
''' </summary>
Friend Class AccNrFullOrPartial
  Inherits AccLinkBase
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

  Public Overrides ReadOnly Property Link() As String
    Get
      Return Me.TokenString
    End Get
  End Property

  ''' <summary>
  ''' Only '+', '(', ')' and whitespace end a run; every other character, such as '-', ',' or ':',
  ''' is accepted.
  ''' </summary>
  Private Function IsAccountNumberCharacter(ByRef achar As Char) As Boolean
    If achar = "+" Then
      Return False
    ElseIf achar = "(" Then
      Return False
    ElseIf achar = ")" Then
      Return False
    ElseIf Char.IsWhiteSpace(achar) Then
      Return False
    End If
    Return True
  End Function

  ''' <summary>
  ''' Extends from pos while characters qualify; mintTokenEnd stays -1 when the first one does not.
  ''' Example: 'A100-' at pos 0 runs to 4, is trimmed to 3, and yields 'A100' with an advance of 4.
  ''' </summary>
  Public Function Match(ByRef pos As Integer, ByRef chars() As Char, ByRef instanceifmatch As IToken, ByRef toadvancebyiffound As Integer) As Boolean Implements IToken.Match
    mintTokenStart = pos
    mintTokenEnd = -1
    For j As Integer = pos To chars.Length - 1
      If IsAccountNumberCharacter(chars(j)) Then
        mintTokenEnd = j
        Continue For
      End If
      Exit For
    Next

    ' Guard against Account Number ':AccNr' case. In this case the AccNrFullOrPartial token is prevented from
    ' geobbling up the '-'. An exception is thrown when geobbling occurs during range scanning.
    If mintTokenEnd <> -1 AndAlso chars(mintTokenEnd) = "-" Then
      ' The last char is a '-' therefore this should be target of minus token.
      mintTokenEnd = mintTokenEnd - 1
    End If

    ' An end before the start means no qualifying character, or a lone '-' that was trimmed away.
    ' Either way nothing matches and the advance is 0.
    If mintTokenEnd < mintTokenStart Then
      instanceifmatch = Nothing
      toadvancebyiffound = 0
      Return False
    End If

    ' Length is end - start + 1, so advancing by it puts the Scanner just past the token.
    mstrTokenString = New String(chars, mintTokenStart, mintTokenEnd - mintTokenStart + 1)
    instanceifmatch = New AccNrFullOrPartial(mintTokenStart, mintTokenEnd, mstrTokenString)
    toadvancebyiffound = mintTokenEnd - mintTokenStart + 1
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
