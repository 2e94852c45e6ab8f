''' <summary>
''' Recognises the separator in an account range: a colon or the word TO, together with the
''' whitespace on either side. It is first in the Tokens matcher list, so at each position it is
''' tried before Spaces and AccNrFullOrPartial. The Scanner folds number, separator, number into an
''' AccRange. The Parser rejects a separator that is not between two account numbers.
''' </summary>
Friend Class AccRangeSeparator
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
  ''' Matches for TO and : tokens, but understands spaces around these and matches these and returns token appropriately positioned.
  ''' </summary>
  ''' <param name="pos"></param>
  ''' <param name="chars"></param>
  ''' <param name="instanceifmatch"></param>
  ''' <param name="toadvancebyiffound"></param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Function Match(ByRef pos As Integer, ByRef chars() As Char, ByRef instanceifmatch As IToken, ByRef toadvancebyiffound As Integer) As Boolean Implements IToken.Match
    ' Spaces before and after the separator are counted separately because the token length is
    ' rebuilt from these counts.
    Dim prespacecount As Short = 0
    Dim postspacecount As Short = 0
    Dim toTextFound As Boolean = False
    Dim colonfound As Boolean = False
    Dim pastrangeseparator As Boolean = False
    For j As Integer = pos To chars.Length - 1
      If Char.IsWhiteSpace(chars(j)) Then
        If pastrangeseparator = True Then
          postspacecount += 1
        Else
          prespacecount += 1
        End If
        Continue For
      ElseIf pastrangeseparator = False AndAlso chars(j) = ":" Then
        colonfound = True
        pastrangeseparator = True
        Continue For
      ElseIf pastrangeseparator = True OrElse Char.ToUpper(chars(j)) <> "T" Then
        Exit For
      ElseIf j + 1 >= chars.Length OrElse Char.ToUpper(chars(j + 1)) <> "O" Then
        Exit For
      Else
        j = j + 1
        toTextFound = True
        pastrangeseparator = True
      End If
    Next

    ' The word form needs whitespace on both sides. Example: ' TO ' at pos 4 gives end 4-1+1+1+2 =
    ' 7 and an advance of 4, while 'TO' without spaces does not match.
    If toTextFound AndAlso prespacecount > 0 AndAlso postspacecount > 0 Then
      mintTokenStart = pos
      mintTokenEnd = pos - 1 + prespacecount + postspacecount + 2
      mstrTokenString = New String(chars, mintTokenStart, mintTokenEnd - mintTokenStart + 1)
      instanceifmatch = New AccRangeSeparator(mintTokenStart, mintTokenEnd, mstrTokenString)
      toadvancebyiffound = mintTokenEnd - mintTokenStart + 1
      Return True
    ElseIf colonfound Then
      mintTokenStart = pos
      mintTokenEnd = pos - 1 + prespacecount + postspacecount + 1
      mstrTokenString = New String(chars, mintTokenStart, mintTokenEnd - mintTokenStart + 1)
      instanceifmatch = New AccRangeSeparator(mintTokenStart, mintTokenEnd, mstrTokenString)
      toadvancebyiffound = mintTokenEnd - mintTokenStart + 1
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
